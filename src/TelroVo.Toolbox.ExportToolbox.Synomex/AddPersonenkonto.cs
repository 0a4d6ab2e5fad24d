/*
 * Reads the debitor accounts of one client's fiscal year through COM objects. It copies each
 * account's partner, person-account and account data into a new AddPersonenkonto, then either
 * collects the items or appends each one at once to a delimited text file. GetDebitoren walks the
 * debitor collection with GetFirst and GetNext and fills each item in one of two modes chosen by
 * ChkSemikolonStammdaten. It then reads the fields both modes share. AusgabeHeader and
 * AusgabeAddison emit the same columns in the same order, and faktoren supplies the options,
 * delimiter and period and receives the running count AnzahlDebitoren.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Each account becomes its own instance: GetDebitoren builds new items, while the instance it
    /// is called on only lends its type name to error records. All setters are private, so values
    /// are only assigned inside GetDebitoren.
    /// </summary>
    public class AddPersonenkonto : IDataItem
    {
        /// <summary>
        /// Kontonummer
        /// </summary>
        public string KONTO { get; private set; }

        /// <summary>
        /// Properties with an empty-string default stay empty when no branch assigns them, and the
        /// others start as null. Either way AusgabeAddison writes an empty cell, because
        /// concatenating null with the delimiter yields just the delimiter.
        /// </summary>
        public string BEZEICHNUNG { get; private set; } = "";

        public string BEZEICHNUNG2 { get; private set; } = "";

        public string BEZEICHNUNG3 { get; private set; } = "";

        public string ANSPRECHPARTNER { get; private set; }

        public string ANREDE { get; private set; }

        public string BRIEFANREDE { get; private set; } = "";

        public string GRUSSFORMEL { get; private set; } = "";

        /// <summary>
        /// Taken from faktoren.MandantNummer for every account, not read from the account data.
        /// </summary>
        public int Mandant { get; private set; }

        public string STRASSE { get; private set; }

        public string PLZ { get; private set; } = "";

        public string ORT { get; private set; } = "";

        public string LAND { get; private set; } = "";

        public string PLZPOSTFACH { get; private set; } = "";

        public string PLZ_GROSS { get; private set; } = "";

        public string POSTFACH { get; private set; } = "";

        public string BRANCHE { get; private set; }


        public string TELEFON1 { get; private set; }

        public string TELEFON2 { get; private set; }


        public string MOBIL { get; private set; }

        public string TELEFAX { get; private set; }

        public string DFUE { get; private set; }

        public string EMAIL { get; private set; }

        public string WEBADRESSE { get; private set; }

        /// <summary>
        /// Umsatzsteuer-Identifikationsnummer
        /// </summary>
        public string USTID { get; private set; }

        public string BANKNAME1 { get; private set; }

        public string IBAN1 { get; private set; }

        public string SWIFT1 { get; private set; }

        public string BANKNAME2 { get; private set; }

        public string IBAN2 { get; private set; }

        public string SWIFT2 { get; private set; }

        public string BANKNAME3 { get; private set; }


        public string IBAN3 { get; private set; }

        public string SWIFT3 { get; private set; }

        public string VERDICHTKONTO { get; private set; }

        public string KONTIERHILFE { get; private set; }


        public string STEUERSL { get; private set; }


        /// <summary>
        /// Buchungstextvorschlag
        /// </summary>
        public string BUCHUNGSTEXT { get; private set; }

        /// <summary>
        /// Steuer-/ VAT-Nummer
        /// </summary>
        public string STEUERNUMMER { get; private set; }

        public string ZAHLUNGSART { get; private set; }

        /// <summary>
        /// Integer fields such as this one are written with string.Format, so an unassigned value,
        /// for example when there is no person-account object, appears as 0.
        /// </summary>
        public int ZAHLSL { get; private set; }

        public int MAHNKONTO { get; private set; }

        public int MISCHKONTO { get; private set; }


        public int DIVERSES { get; private set; }

        public int SPRACHSCHLUESSEL { get; private set; }

        public string KUNDENNUMMER { get; private set; }

        /// <summary>
        /// Written with string.Format under the current culture, so the decimal separator in the
        /// file follows the machine's settings.
        /// </summary>
        public decimal KREDITLIMIT { get; private set; }

        public string VERSICHERUNGSNR { get; private set; }

        public string VERSICHERUNG { get; private set; }

        public decimal KREDITLIMITVERSICHERT { get; private set; }

        public int SORTSL1 { get; private set; }

        public int SORTSL2 { get; private set; }

        public int SORTSL3 { get; private set; }

        public int KOST1EiNGABE { get; private set; }


        public int KOST2EINGABE { get; private set; }

        public string VERBANDSNR { get; private set; }

        public string VERBAND { get; private set; }

        public string MITGLIEDSNR { get; private set; }

        /// <summary>
        /// 1 = Gesperrt
        /// </summary>
        public int GESPERRT { get; private set; }

        public string HINWEIS { get; private set; }

        /// <summary>
        /// Freie Felder
        /// </summary>        
        public string FREIESFELD1 { get; private set; } = string.Empty;

        /// <summary>
        /// Freie Felder
        /// </summary> 
        public string FREIESFELD2 { get; private set; } = string.Empty;

        /// <summary>
        /// Freie Felder
        /// </summary> 
        public string FREIESFELD3 { get; private set; } = string.Empty;

        /// <summary>
        /// Freie Felder
        /// </summary> 
        public string FREIESFELD4 { get; private set; } = string.Empty;

        /// <summary>
        /// Freie Felder
        /// </summary>
        public string FREIESFELD5 { get; private set; } = string.Empty;

        /// <summary>
        /// Alphanummerischer Sortierbegriff, auf KONTO01 gesucht und sortiert. Personen/Kreditoren/Debitoren
        /// </summary>
        public string KURZBEZ { get; private set; }

        /// <summary>
        /// Returns an empty list when the client has no Fibu project. In direct mode each item is
        /// written and the list cleared within the same pass, so the list comes back empty.
        /// Otherwise the list holds one item per account read. An exception for any account is
        /// recorded in steuerung and rethrown, which ends the walk.
        /// </summary>
        public List<IDataItem> GetDebitoren(Steuerung steuerung,
            AddBOManager addBOManager, Faktoren faktoren)
        {
            // In direct mode this list never holds more than the current account, since it is
            // cleared after each write.
            List<IDataItem> stammContent = new List<IDataItem>();

            // Only addprojectObject is checked for null. The fiscal year and its accounts come
            // from the separate addFibuprojectObject created below.
            AddProject addprojectObject;
            IAddMandant addmandantObject;
            AddFibuProjectImp addFibuprojectObject;
            // These starting instances are replaced by the objects from the fiscal-year lookup
            // when a project exists. If no project exists, they are not used.
            RwDebitorkonten rwDebitorkontenObject = new RwDebitorkonten();
            RwFibuKonto rwDebitorObject = new RwFibuKonto();
            RwFibuWJ rwFibuWjObject = new RwFibuWJ();

            // The client object is looked up by its number. Its Fibu project decides below whether
            // any accounts are read at all.
            addmandantObject = addBOManager[faktoren.MandantNummer];
            addprojectObject = addmandantObject.GetFibuProject;
            // DateTime.Now.ToString() follows the current culture. Colons, slashes and spaces are replaced
            // so the timestamp can sit in a file name. Other characters of the culture's date
            // format, such as dots, stay as they are.
            string stringNow = Faktoren.Zeitstempel;
            // Holds the file extension: .csv by default, or .txt when OptExportTxt is set.
            string csvDelimiter = ".csv";
            if (faktoren.OptExportTxt)
            {
                csvDelimiter = ".txt";
            }

            string outFile = string.Empty;
            // Example: client 12 with OptTimestampYes and OptExportTxt both off gives
            // 12_Direkt_Stamm_Debitoren.csv. With the timestamp on, the Zeitstempel text sits
            // between an added underscore and the extension. Without a timestamp, every run writes
            // to the same file name.
            if (faktoren.OptTimestampYes)
            {
                outFile = faktoren.MandantNummer + "_Direkt_Stamm_Debitoren" +
                    "_" + stringNow + csvDelimiter;
            }
            else
            {
                outFile = faktoren.MandantNummer + "_Direkt_Stamm_Debitoren" + csvDelimiter;
            }

            // When the client has no Fibu project, the loop is skipped and the method returns an
            // empty list.
            if (addprojectObject != null)
            {
                // The new project object is bound to the client number before it is asked for the
                // fiscal year. The lookup depends on that binding.
                addFibuprojectObject = new AddFibuProjectImp();
                addFibuprojectObject.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is found by the month and year of JahrVon. JahrBis plays no part
                // in the lookup.
                rwFibuWjObject = addFibuprojectObject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                rwDebitorkontenObject = rwFibuWjObject.m_Debitorkonten;
                // GetFirst starts the walk and each pass ends with GetNext. A null result from
                // either call ends the loop.
                rwDebitorObject = rwDebitorkontenObject.GetFirst;

                while (rwDebitorObject != null)
                {
                    // A fresh item per account, so values of one account never carry over to the
                    // next.
                    var item = new AddPersonenkonto();
                    item.Mandant = faktoren.MandantNummer;
                    RwPersKontoData personenKontoObject = rwDebitorObject.m_pPersonenKontoData;
                    // The partner and person-account objects may each be null. Every read from
                    // them below checks for that first.
                    IAddGeschaeftspartner rwgpObject = rwDebitorObject.GetGP;

                    // Any exception while reading or writing one account, such as a failed
                    // write, is recorded in steuerung.Exceptions and rethrown, so the export stops
                    // instead of going on without that account.
                    try
                    {
                        // KONTO is set before the mode choice, so both modes share it.
                        item.KONTO = rwDebitorObject.m_KontoNr;

                        // With ChkSemikolonStammdaten set, text fields pass through Replace, so
                        // each ';' becomes faktoren.ReplaceCharStammdaten and cannot split a
                        // semicolon-delimited row. Example: with '/' as the replacement, 'A;B'
                        // becomes 'A/B'.
                        if (faktoren.ChkSemikolonStammdaten)
                        {


                            #region Addison Optionen

                            #region Stammdaten

                            #region GP

                            try
                            {
                                // An empty or null short name becomes the text
                                // AutoAnlage-Exporter. The catch gives the same text when reading
                                // the COM property or replacing throws.
                                if (!string.IsNullOrEmpty(rwDebitorObject.m_Kurzbezeichnung))
                                {
                                    item.KURZBEZ = rwDebitorObject.m_Kurzbezeichnung.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.KURZBEZ = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception)
                            {
                                item.KURZBEZ = "AutoAnlage-Exporter";
                            }

                            try
                            {
                                // The name follows the same rule as the short name: empty, null or
                                // unreadable values give AutoAnlage-Exporter.
                                if (!string.IsNullOrEmpty(rwDebitorObject.m_Name))
                                {
                                    item.BEZEICHNUNG = rwDebitorObject.m_Name.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.BEZEICHNUNG = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception)
                            {
                                item.BEZEICHNUNG = "AutoAnlage-Exporter";
                            }

                            // Without a partner object, the second and third name get
                            // AutoAnlage-Exporter, and the salutation and country fields become
                            // empty. The post-box fields then keep their empty defaults.
                            if (rwgpObject != null)
                            {
                                if (!string.IsNullOrEmpty(rwgpObject.m_Name2))
                                {
                                    item.BEZEICHNUNG2 = rwgpObject.m_Name2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                }

                                if (!string.IsNullOrEmpty(rwgpObject.m_Name3))
                                {
                                    item.BEZEICHNUNG3 = rwgpObject.m_Name3.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                }

                                // Unlike the names, an empty salutation, letter salutation,
                                // closing or country becomes empty text rather than
                                // AutoAnlage-Exporter.
                                if (!string.IsNullOrEmpty(rwgpObject.m_Anrede))
                                {
                                    item.ANREDE = rwgpObject.m_Anrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.ANREDE = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(rwgpObject.m_Briefanrede))
                                {
                                    item.BRIEFANREDE = rwgpObject.m_Briefanrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.BRIEFANREDE = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(rwgpObject.m_Grussformel))
                                {
                                    item.GRUSSFORMEL = rwgpObject.m_Grussformel.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.GRUSSFORMEL = string.Empty;
                                }

                                if (!string.IsNullOrEmpty(rwgpObject.m_Staat))
                                {
                                    item.LAND = rwgpObject.m_Staat.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                else
                                {
                                    item.LAND = string.Empty;
                                }

                                // These three reads have no empty check. A null value is read as
                                // empty text, so the account is kept.
                                item.PLZPOSTFACH = (rwgpObject.m_PLZPostfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.PLZ_GROSS = (rwgpObject.m_PLZGrossempf ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.POSTFACH = (rwgpObject.m_Postfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            }
                            else
                            {
                                item.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                item.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                item.ANREDE = string.Empty;
                                item.BRIEFANREDE = string.Empty;
                                item.GRUSSFORMEL = string.Empty;
                                item.LAND = string.Empty;
                            }

                            // Each value is turned from null to empty text before Replace, since
                            // Replace on null would throw into the outer catch and stop the
                            // export.
                            if (personenKontoObject != null)
                            {
                                item.ANSPRECHPARTNER = (personenKontoObject.m_Ansprechpartner ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.STRASSE = (personenKontoObject.m_Strasse ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.ORT = (personenKontoObject.m_Ort ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                // Phone numbers are read by slot: slot 1 fills TELEFON1 and slot 2
                                // fills TELEFON2.
                                item.TELEFON1 = (personenKontoObject.get_m_Telefon(1) ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.TELEFON2 = (personenKontoObject.get_m_Telefon(2) ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.MOBIL = (personenKontoObject.m_Autotelefon ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.TELEFAX = (personenKontoObject.m_Fax ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.DFUE = (personenKontoObject.m_DFUE ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.EMAIL = (personenKontoObject.m_Email ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.WEBADRESSE = (personenKontoObject.m_Webadresse ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.USTID = (personenKontoObject.m_USTID ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.STEUERNUMMER = (personenKontoObject.m_Steuernummer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.BRANCHE = (personenKontoObject.m_Branche ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.KUNDENNUMMER = (personenKontoObject.m_Kundennummer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.BUCHUNGSTEXT = (personenKontoObject.m_BuchungstextVorschlag ?? "").Replace(";", faktoren.ReplaceCharStammdaten);


                                // Count() walks the characters and gives the same number as
                                // Length. Example: a 300-character text keeps its first 254
                                // characters, and a text of exactly 254 characters stays whole.
                                if (item.BUCHUNGSTEXT.Count() > 254)
                                {
                                    item.BUCHUNGSTEXT = item.BUCHUNGSTEXT.Substring(0, 254);
                                }

                                // A free field is only overwritten when the source is not null, so
                                // a missing one keeps its empty default.
                                if (personenKontoObject.m_FreiesFeld1 != null)
                                {
                                    item.FREIESFELD1 = personenKontoObject.m_FreiesFeld1.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (personenKontoObject.m_FreiesFeld2 != null)
                                {
                                    item.FREIESFELD2 = personenKontoObject.m_FreiesFeld2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (personenKontoObject.m_FreiesFeld3 != null)
                                {
                                    item.FREIESFELD3 = personenKontoObject.m_FreiesFeld3.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (personenKontoObject.m_FreiesFeld4 != null)
                                {
                                    item.FREIESFELD4 = personenKontoObject.m_FreiesFeld4.Replace(";", faktoren.ReplaceCharStammdaten);
                                }

                                if (personenKontoObject.m_FreiesFeld5 != null)
                                {
                                    item.FREIESFELD5 = personenKontoObject.m_FreiesFeld5.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                            }

                            // These debitor fields are read without empty checks. A null value
                            // is read as empty text.
                            item.VERSICHERUNGSNR = (rwDebitorObject.m_VersicherungsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            item.VERSICHERUNG = (rwDebitorObject.m_NameVersicherer ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            item.VERBANDSNR = (rwDebitorObject.m_VerbandsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            item.VERBAND = (rwDebitorObject.m_Verband ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            item.MITGLIEDSNR = (rwDebitorObject.m_MitgliedsNr ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            // The blocked flag is set here and again in the shared part below,
                            // from the same source.
                            item.GESPERRT = rwDebitorObject.m_Gesperrt;
                            item.HINWEIS = (rwDebitorObject.m_Hinweis ?? "").Replace(";", faktoren.ReplaceCharStammdaten);

                            #endregion

                            #region Personenkonto

                            #endregion

                            #endregion

                            #endregion
                        }
                        else
                        {
                            #region Addison Optionen

                            #region Stammdaten

                            #region GP

                            // Without ChkSemikolonStammdaten, the short name and name are copied
                            // unchanged, so a ';' in them stays in the output. Empty or unreadable
                            // values still get AutoAnlage-Exporter.
                            try
                            {
                                if (!string.IsNullOrEmpty(rwDebitorObject.m_Kurzbezeichnung))
                                {
                                    item.KURZBEZ = rwDebitorObject.m_Kurzbezeichnung;
                                }
                                else
                                {
                                    item.KURZBEZ = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception)
                            {
                                item.KURZBEZ = "AutoAnlage-Exporter";
                            }

                            try
                            {
                                if (!string.IsNullOrEmpty(rwDebitorObject.m_Name))
                                {
                                    item.BEZEICHNUNG = rwDebitorObject.m_Name;
                                }
                                else
                                {
                                    item.BEZEICHNUNG = "AutoAnlage-Exporter";
                                }
                            }
                            catch (Exception)
                            {
                                item.BEZEICHNUNG = "AutoAnlage-Exporter";
                            }

                            // The partner's text fields still pass through Replace in this mode. A
                            // null field throws inside Replace, and its catch supplies
                            // AutoAnlage-Exporter or empty text. An empty but non-null name stays
                            // empty here, whereas the other branch gives it AutoAnlage-Exporter.
                            if (rwgpObject != null)
                            {
                                try
                                {
                                    item.BEZEICHNUNG2 = rwgpObject.m_Name2.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                }

                                try
                                {
                                    item.BEZEICHNUNG3 = rwgpObject.m_Name3.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                }

                                try
                                {
                                    item.ANREDE = rwgpObject.m_Anrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.ANREDE = string.Empty;
                                }

                                try
                                {
                                    item.BRIEFANREDE = rwgpObject.m_Briefanrede.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.BRIEFANREDE = string.Empty;
                                }

                                try
                                {
                                    item.GRUSSFORMEL = rwgpObject.m_Grussformel.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.GRUSSFORMEL = string.Empty;
                                }

                                try
                                {
                                    item.LAND = rwgpObject.m_Staat.Replace(";", faktoren.ReplaceCharStammdaten);
                                }
                                catch (Exception)
                                {
                                    item.LAND = string.Empty;
                                }

                                // These three are not covered by a per-field catch. A null value
                                // here is read as empty text.
                                item.PLZPOSTFACH = (rwgpObject.m_PLZPostfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.PLZ_GROSS = (rwgpObject.m_PLZGrossempf ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                                item.POSTFACH = (rwgpObject.m_Postfach ?? "").Replace(";", faktoren.ReplaceCharStammdaten);
                            }
                            else
                            {
                                item.BEZEICHNUNG2 = "AutoAnlage-Exporter";
                                item.BEZEICHNUNG3 = "AutoAnlage-Exporter";
                                item.ANREDE = string.Empty;
                                item.BRIEFANREDE = string.Empty;
                                item.GRUSSFORMEL = string.Empty;
                                item.LAND = string.Empty;
                            }

                            // Values are copied as returned, with no null-to-empty step. A null
                            // stays null and is written as an empty cell.
                            if (personenKontoObject != null)
                            {
                                item.ANSPRECHPARTNER = personenKontoObject.m_Ansprechpartner;
                                item.STRASSE = personenKontoObject.m_Strasse;
                                item.ORT = personenKontoObject.m_Ort;
                                item.TELEFON1 = personenKontoObject.get_m_Telefon(1);
                                item.TELEFON2 = personenKontoObject.get_m_Telefon(2);
                                item.MOBIL = personenKontoObject.m_Autotelefon;
                                item.TELEFAX = personenKontoObject.m_Fax;
                                item.DFUE = personenKontoObject.m_DFUE;
                                item.EMAIL = personenKontoObject.m_Email;
                                item.WEBADRESSE = personenKontoObject.m_Webadresse;
                                item.USTID = personenKontoObject.m_USTID;
                                item.STEUERNUMMER = personenKontoObject.m_Steuernummer;
                                item.BRANCHE = personenKontoObject.m_Branche;
                                item.KUNDENNUMMER = personenKontoObject.m_Kundennummer;
                                item.BUCHUNGSTEXT = personenKontoObject.m_BuchungstextVorschlag ?? "";


                                // A null booking text was read as empty text above. Longer texts
                                // are cut to 254 characters as in the other branch.
                                if (item.BUCHUNGSTEXT.Count() > 254)
                                {
                                    item.BUCHUNGSTEXT = item.BUCHUNGSTEXT.Substring(0, 254);
                                }

                                // As in the other branch, a null free field leaves the empty
                                // default in place.
                                if (personenKontoObject.m_FreiesFeld1 != null)
                                {
                                    item.FREIESFELD1 = personenKontoObject.m_FreiesFeld1;
                                }

                                if (personenKontoObject.m_FreiesFeld2 != null)
                                {
                                    item.FREIESFELD2 = personenKontoObject.m_FreiesFeld2;
                                }

                                if (personenKontoObject.m_FreiesFeld3 != null)
                                {
                                    item.FREIESFELD3 = personenKontoObject.m_FreiesFeld3;
                                }

                                if (personenKontoObject.m_FreiesFeld4 != null)
                                {
                                    item.FREIESFELD4 = personenKontoObject.m_FreiesFeld4;
                                }

                                if (personenKontoObject.m_FreiesFeld5 != null)
                                {
                                    item.FREIESFELD5 = personenKontoObject.m_FreiesFeld5;
                                }
                            }

                            // These debitor fields are copied unchanged. In this mode GESPERRT is
                            // set only in the shared part below.
                            item.VERSICHERUNGSNR = rwDebitorObject.m_VersicherungsNr;
                            item.VERSICHERUNG = rwDebitorObject.m_NameVersicherer;
                            item.VERBANDSNR = rwDebitorObject.m_VerbandsNr;
                            item.VERBAND = rwDebitorObject.m_Verband;
                            item.MITGLIEDSNR = rwDebitorObject.m_MitgliedsNr;
                            item.HINWEIS = rwDebitorObject.m_Hinweis;

                            #endregion

                            #endregion

                            #region Personenkonto

                            #endregion

                            #endregion
                        }

                        #region Addison Optionen

                        #region Stammdaten



                        #region Personenkonto

                        // This part runs in both modes. Its values are copied without the
                        // semicolon replacement, whichever mode is chosen.
                        if (personenKontoObject != null)
                        {
                            item.PLZ = personenKontoObject.m_PLZ;

                            // Up to three bank connections are read by slot numbers 1 to 3. Each
                            // slot gives a bank name, an IBAN and a SWIFT code.
                            item.BANKNAME1 = personenKontoObject.get_m_Bankname(1);
                            item.IBAN1 = personenKontoObject.get_m_IBAN(1);
                            item.SWIFT1 = personenKontoObject.get_m_SWIFT(1);

                            item.BANKNAME2 = personenKontoObject.get_m_Bankname(2);
                            item.IBAN2 = personenKontoObject.get_m_IBAN(2);
                            item.SWIFT2 = personenKontoObject.get_m_SWIFT(2);

                            item.BANKNAME3 = personenKontoObject.get_m_Bankname(3);
                            item.IBAN3 = personenKontoObject.get_m_IBAN(3);
                            item.SWIFT3 = personenKontoObject.get_m_SWIFT(3);

                            item.VERDICHTKONTO = personenKontoObject.m_VerdichtungsKontp;
                            item.ZAHLUNGSART = personenKontoObject.m_Zahlungsart;
                            item.MAHNKONTO = personenKontoObject.m_KontoMahnen;
                            item.MISCHKONTO = personenKontoObject.m_MischKonto;
                            item.DIVERSES = personenKontoObject.m_DiversesKonto;
                            item.SPRACHSCHLUESSEL = personenKontoObject.m_Sprachschluessel;
                            // Sort keys are read by slots 1 to 3 into SORTSL1 to SORTSL3.
                            item.SORTSL1 = personenKontoObject.get_m_ASSortierung(1);
                            item.SORTSL2 = personenKontoObject.get_m_ASSortierung(2);
                            item.SORTSL3 = personenKontoObject.get_m_ASSortierung(3);
                            item.STEUERSL = personenKontoObject.m_Steuerschluessel;
                            item.KONTIERHILFE = personenKontoObject.m_Kontierungshilfe;
                            item.ZAHLSL = personenKontoObject.m_Zahlungskondition;
                        }

                        #endregion


                        #endregion
                        #region Konto

                        // Account-level values come straight from the debitor object, so they are
                        // filled even when there is no person-account object.
                        item.GESPERRT = rwDebitorObject.m_Gesperrt;
                        item.KREDITLIMIT = rwDebitorObject.m_Kreditlimit;
                        item.KREDITLIMITVERSICHERT = rwDebitorObject.m_KreditlimitVersichert;
                        item.KOST1EiNGABE = rwDebitorObject.m_Kost1EingabePflicht;
                        item.KOST2EINGABE = rwDebitorObject.m_Kost2EingabePflicht;

                        #endregion


                        #endregion




                        // The item must be added before the direct write, because the write takes
                        // its header and rows from this list.
                        stammContent.Add(item);

                        // In direct mode each account is appended to the file as soon as it is
                        // read, instead of being handed back to the caller.
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // Files go into one subfolder per client and period: PathExport, then
                            // the client number, then the short start and end dates joined by a
                            // hyphen. The dates are formatted by the current culture.
                            string exportPfadSub = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                            // CreateDirectory also builds missing parent folders. The Exists check
                            // only skips the call when the folder is already there.
                            if (!Directory.Exists(exportPfadSub))
                            {
                                Directory.CreateDirectory(exportPfadSub);
                            }

                            List<string> writecontentoutputDirekt = new List<string>();
                            // Because the list is cleared after every write, this first item is
                            // the account just read.
                            var firstStammItem = stammContent.FirstOrDefault();

                            // The header line is written only when the file does not exist yet. A
                            // file left by an earlier run, as happens without a timestamp in the
                            // name, gets more rows and no second header.
                            if (!File.Exists(Path.Combine(exportPfadSub, outFile)))
                            {
                                writecontentoutputDirekt.Add(firstStammItem.AusgabeHeader(faktoren).ToString());
                            }

                            foreach (var stammItem in stammContent)
                            {
                                writecontentoutputDirekt.Add(stammItem.AusgabeAddison(faktoren).ToString());
                            }

                            // AppendAllLines creates the file when needed and ends each line with
                            // a line break. The text is encoded with Encoding.Default, whose code
                            // page depends on the platform and machine.
                            File.AppendAllLines(Path.Combine(exportPfadSub, outFile), writecontentoutputDirekt.ToArray(), Encoding.Default);

                            // Clearing here lets the next pass write only its own account. It also
                            // means the method returns an empty list in this mode.
                            stammContent.Clear();
                            writecontentoutputDirekt.Clear();

                            // Counts only accounts that reached the file. A failed write throws
                            // before this line.
                            faktoren.AnzahlDebitoren++;
                        }
                    }
                    catch (Exception ex)
                    {
                        // The record holds the client number, two zeros, the message, the label
                        // Direkt OLE and this class's name. A bare throw keeps the original stack
                        // trace.
                        steuerung.Exceptions.Add(new Helpers.Exceptions(faktoren.MandantNummer, 0, 0, ex.Message, "Direkt OLE", this.GetType().Name));
                        throw;
                    }

                    // The partner, person-account and account RCWs are released on every pass that
                    // does not throw, so that COM references do not pile up while the collection
                    // is walked.
                    if (rwgpObject != null)
                    {
                        // IsComObject guards each release, because ReleaseComObject throws when
                        // given an object that is not a runtime-callable wrapper.
                        if (Marshal.IsComObject(rwgpObject)) Marshal.ReleaseComObject(rwgpObject);
                    }
                    if (personenKontoObject != null)
                    {
                        if (Marshal.IsComObject(personenKontoObject)) Marshal.ReleaseComObject(personenKontoObject);
                    }
                    if (Marshal.IsComObject(rwDebitorObject)) Marshal.ReleaseComObject(rwDebitorObject);
                    // The next account is fetched only after the current wrapper has been
                    // released.
                    rwDebitorObject = rwDebitorkontenObject.GetNext;
                }
            }

            // In non-direct mode, the count equals the accounts read.
            if (faktoren.OptDirektAusgabeNein)
            {
                // Only the OptDirektAusgabeNein flag triggers this. If neither it nor
                // OptDirektAusgabeJa is set, AnzahlDebitoren keeps whatever value it had.
                faktoren.AnzahlDebitoren = stammContent.Count;
            }
            return stammContent;
        }

        /// <summary>
        /// Suffix naming this export. The direct file name in GetDebitoren puts _Direkt before the
        /// same text.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Debitoren";
        }

        /// <summary>
        /// Column names in the order AusgabeAddison writes the values. Each name, including the
        /// last, is followed by the delimiter, so the line ends with one. A column moved or added
        /// here must be moved or added at the same place in AusgabeAddison.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("Mandant" + faktoren.Delimiter);
            sb.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            sb.Append("Exportdatum" + faktoren.Delimiter);
            sb.Append("KONTO" + faktoren.Delimiter);
            sb.Append("KURZBEZ" + faktoren.Delimiter);
            sb.Append("BEZEICHNUNG" + faktoren.Delimiter);
            sb.Append("BEZEICHNUNG2" + faktoren.Delimiter);
            sb.Append("BEZEICHNUNG3" + faktoren.Delimiter);
            sb.Append("STRASSE" + faktoren.Delimiter);
            sb.Append("PLZ" + faktoren.Delimiter);
            sb.Append("ORT" + faktoren.Delimiter);
            sb.Append("LAND" + faktoren.Delimiter);
            sb.Append("ANSPRECHPARTNER" + faktoren.Delimiter);
            sb.Append("ANREDE" + faktoren.Delimiter);
            sb.Append("BRIEFANREDE" + faktoren.Delimiter);
            sb.Append("GRUSSFORMEL" + faktoren.Delimiter);
            sb.Append("PLZPOSTFACH" + faktoren.Delimiter);
            sb.Append("POSTFACH" + faktoren.Delimiter);
            sb.Append("PLZ_GROSS" + faktoren.Delimiter);
            sb.Append("BRANCHE" + faktoren.Delimiter);
            sb.Append("TELEFON1" + faktoren.Delimiter);
            sb.Append("TELEFON2" + faktoren.Delimiter);
            sb.Append("MOBIL" + faktoren.Delimiter);
            sb.Append("TELEFAX" + faktoren.Delimiter);
            sb.Append("DFUE" + faktoren.Delimiter);
            sb.Append("EMAIL" + faktoren.Delimiter);
            sb.Append("WEBADRESSE" + faktoren.Delimiter);
            sb.Append("USTID" + faktoren.Delimiter);
            sb.Append("BANKNAME1" + faktoren.Delimiter);
            sb.Append("IBAN1" + faktoren.Delimiter);
            sb.Append("SWIFT1" + faktoren.Delimiter);
            sb.Append("BANKNAME2" + faktoren.Delimiter);
            sb.Append("IBAN2" + faktoren.Delimiter);
            sb.Append("SWIFT2" + faktoren.Delimiter);
            sb.Append("BANKNAME3" + faktoren.Delimiter);
            sb.Append("IBAN3" + faktoren.Delimiter);
            sb.Append("SWIFT3" + faktoren.Delimiter);
            sb.Append("VERDICHTKONTO" + faktoren.Delimiter);
            sb.Append("KONTIERHILFE" + faktoren.Delimiter);
            sb.Append("STEUERSL" + faktoren.Delimiter);
            sb.Append("BUCHUNGSTEXT" + faktoren.Delimiter);
            sb.Append("STEUERNUMMER" + faktoren.Delimiter);
            sb.Append("ZAHLUNGSART" + faktoren.Delimiter);
            sb.Append("ZAHLSL" + faktoren.Delimiter);
            sb.Append("MAHNKONTO" + faktoren.Delimiter);
            sb.Append("MISCHKONTO" + faktoren.Delimiter);
            sb.Append("DIVERSES" + faktoren.Delimiter);
            sb.Append("SPRACHSCHLUESSEL" + faktoren.Delimiter);
            sb.Append("KUNDENNUMMER" + faktoren.Delimiter);
            sb.Append("KREDITLIMIT" + faktoren.Delimiter);
            sb.Append("VERSICHERUNGSNR" + faktoren.Delimiter);
            sb.Append("VERSICHERUNG" + faktoren.Delimiter);
            sb.Append("KREDITLIMITVERSICHERT" + faktoren.Delimiter);
            sb.Append("SORTSL1" + faktoren.Delimiter);
            sb.Append("SORTSL2" + faktoren.Delimiter);
            sb.Append("SORTSL3" + faktoren.Delimiter);
            sb.Append("KOST1EiNGABE" + faktoren.Delimiter);
            sb.Append("KOST2EINGABE" + faktoren.Delimiter);
            sb.Append("VERBANDSNR" + faktoren.Delimiter);
            sb.Append("VERBAND" + faktoren.Delimiter);
            sb.Append("MITGLIEDSNR" + faktoren.Delimiter);
            sb.Append("GESPERRT" + faktoren.Delimiter);
            sb.Append("HINWEIS" + faktoren.Delimiter);
            sb.Append("FREIESFELD1" + faktoren.Delimiter);
            sb.Append("FREIESFELD2" + faktoren.Delimiter);
            sb.Append("FREIESFELD3" + faktoren.Delimiter);
            sb.Append("FREIESFELD4" + faktoren.Delimiter);
            sb.Append("FREIESFELD5" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            sb.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);

            return sb.ToString();
        }

        /// <summary>
        /// Builds one data row that matches AusgabeHeader column for column, with a delimiter after
        /// every value including the last. Culture-dependent formatting applies to the dates, the
        /// time and the decimal amounts.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            // The period cell joins the short start and end dates with a hyphen, in the current
            // culture's short date format.
            sb.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // DateTime.Now is read for each row, so rows written during a long export carry
            // different times.
            sb.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));
            sb.Append(KONTO + faktoren.Delimiter);
            sb.Append(KURZBEZ + faktoren.Delimiter);

            sb.Append(BEZEICHNUNG + faktoren.Delimiter);
            sb.Append(BEZEICHNUNG2 + faktoren.Delimiter);
            sb.Append(BEZEICHNUNG3 + faktoren.Delimiter);
            sb.Append(STRASSE + faktoren.Delimiter);
            sb.Append(PLZ + faktoren.Delimiter);
            sb.Append(ORT + faktoren.Delimiter);
            sb.Append(LAND + faktoren.Delimiter);
            sb.Append(ANSPRECHPARTNER + faktoren.Delimiter);
            sb.Append(ANREDE + faktoren.Delimiter);
            sb.Append(BRIEFANREDE + faktoren.Delimiter);
            sb.Append(GRUSSFORMEL + faktoren.Delimiter);
            sb.Append(PLZPOSTFACH + faktoren.Delimiter);
            sb.Append(POSTFACH + faktoren.Delimiter);
            sb.Append(PLZ_GROSS + faktoren.Delimiter);
            sb.Append(BRANCHE + faktoren.Delimiter);
            sb.Append(TELEFON1 + faktoren.Delimiter);
            sb.Append(TELEFON2 + faktoren.Delimiter);
            sb.Append(MOBIL + faktoren.Delimiter);
            sb.Append(TELEFAX + faktoren.Delimiter);
            sb.Append(DFUE + faktoren.Delimiter);
            sb.Append(EMAIL + faktoren.Delimiter);
            sb.Append(WEBADRESSE + faktoren.Delimiter);
            sb.Append(USTID + faktoren.Delimiter);
            sb.Append(BANKNAME1 + faktoren.Delimiter);
            sb.Append(IBAN1 + faktoren.Delimiter);
            sb.Append(SWIFT1 + faktoren.Delimiter);
            sb.Append(BANKNAME2 + faktoren.Delimiter);
            sb.Append(IBAN2 + faktoren.Delimiter);
            sb.Append(SWIFT2 + faktoren.Delimiter);
            sb.Append(BANKNAME3 + faktoren.Delimiter);
            sb.Append(IBAN3 + faktoren.Delimiter);
            sb.Append(SWIFT3 + faktoren.Delimiter);
            sb.Append(VERDICHTKONTO + faktoren.Delimiter);
            sb.Append(KONTIERHILFE + faktoren.Delimiter);
            sb.Append(STEUERSL + faktoren.Delimiter);
            // BUCHUNGSTEXT is at most 254 characters, because GetDebitoren cuts it. The other text
            // fields go out at full length.
            sb.Append(BUCHUNGSTEXT + faktoren.Delimiter);
            sb.Append(STEUERNUMMER + faktoren.Delimiter);
            sb.Append(ZAHLUNGSART + faktoren.Delimiter);
            // Integer codes are written as plain numbers, and unassigned ones appear as 0.
            sb.Append(string.Format("{0}{1}", ZAHLSL, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", MAHNKONTO, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", MISCHKONTO, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", DIVERSES, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", SPRACHSCHLUESSEL, faktoren.Delimiter));
            sb.Append(KUNDENNUMMER + faktoren.Delimiter);
            // The decimal limits use the current culture. For example, 1500.5 appears as 1500,5
            // under a German culture, which also changes how the delimiter and the values can be
            // told apart.
            sb.Append(string.Format("{0}{1}", KREDITLIMIT, faktoren.Delimiter));
            sb.Append(VERSICHERUNGSNR + faktoren.Delimiter);
            sb.Append(VERSICHERUNG + faktoren.Delimiter);
            sb.Append(string.Format("{0}{1}", KREDITLIMITVERSICHERT, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", SORTSL1, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", SORTSL2, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", SORTSL3, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", KOST1EiNGABE, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", KOST2EINGABE, faktoren.Delimiter));
            sb.Append(VERBANDSNR + faktoren.Delimiter);
            sb.Append(VERBAND + faktoren.Delimiter);
            sb.Append(MITGLIEDSNR + faktoren.Delimiter);
            sb.Append(string.Format("{0}{1}", GESPERRT, faktoren.Delimiter));
            sb.Append(HINWEIS + faktoren.Delimiter);
            sb.Append(FREIESFELD1 + faktoren.Delimiter);
            sb.Append(FREIESFELD2 + faktoren.Delimiter);
            sb.Append(FREIESFELD3 + faktoren.Delimiter);
            sb.Append(FREIESFELD4 + faktoren.Delimiter);
            sb.Append(FREIESFELD5 + faktoren.Delimiter);
            // Unlike the period cell, these two cells use the full DateTime format of the current
            // culture, including the time part.
            sb.Append(string.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
            sb.Append(string.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));




            return sb.ToString();
        }
    }
}
