/*
 * Reads the creditor accounts of one client's fiscal year from the AFibu connect objects, turns
 * each into a flat StammKreditoren row and bulk-inserts the rows into the SQL table
 * "StammKreditoren". GetKreditoren walks the fiscal year's creditor collection with GetFirst and
 * GetNext. For each account it copies account, business-partner and personal-account data into a
 * new instance, truncates long texts and adds the row to a list. The list is written to SQL
 * through BulkInsert2 whenever it grows past Statics.BatchSizeValueInsert with batching enabled,
 * and once more after the loop. The COM objects read for each account are released before the
 * cursor moves to the next account.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroVo.DataCube.Parameter;
using Addison.Connect.AFibu;
using Addison.Connect.ABasic;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of creditor master data. The instance that runs GetKreditoren only acts as a
    /// factory: every exported account gets its own new instance, filled through the private
    /// setters. Properties without an initialiser start as null for strings or 0 for numbers, and
    /// keep that value when their source object is missing.
    /// </summary>
    public class StammKreditoren : IDataItem
    {
        /// <summary>
        /// Client number copied from faktoren.MandantNummer; it is also part of MandantId and WjId.
        /// </summary>
        public int Mandant { get; private set; }
        public string ANSPRECHPARTNER { get; private set; }
        public string BANKNAME1 { get; private set; }
        public string BANKNAME2 { get; private set; }
        public string BANKNAME3 { get; private set; }
        public string BRANCHE { get; private set; }
        public string BUCHUNGSTEXT { get; private set; }
        public string DFUE { get; private set; }
        public int DIVERSES { get; private set; }
        public string EMAIL { get; private set; }
        public int GESPERRT { get; private set; }
        public string HINWEIS { get; private set; }
        public string IBAN1 { get; private set; }
        public string IBAN2 { get; private set; }
        public string IBAN3 { get; private set; }
        public string KONTIERHILFE { get; private set; }
        public string KONTO { get; private set; }
        public int KOST1EiNGABE { get; private set; }
        public int KOST2EINGABE { get; private set; }
        public string KURZBEZ { get; private set; }
        public string KUNDENNUMMER { get; private set; }
        public decimal KREDITLIMIT { get; private set; }
        public decimal KREDITLIMITVERSICHERT { get; private set; }
        public int MAHNKONTO { get; private set; }
        public int MISCHKONTO { get; private set; }
        public string MITGLIEDSNR { get; private set; }
        public string MOBIL { get; private set; }
        public string ORT { get; private set; }
        public string PLZ { get; private set; }
        public string STRASSE { get; private set; }
        public string STEUERSL { get; private set; }
        public string STEUERNUMMER { get; private set; }
        public int SORTSL1 { get; private set; }
        public int SORTSL2 { get; private set; }
        public int SORTSL3 { get; private set; }
        public int SPRACHSCHLUESSEL { get; private set; }
        public string SWIFT1 { get; private set; }
        public string SWIFT2 { get; private set; }
        public string SWIFT3 { get; private set; }
        public string TELEFON1 { get; private set; }
        public string TELEFON2 { get; private set; }
        public string TELEFAX { get; private set; }
        public string USTID { get; private set; }
        public string VERBANDSNR { get; private set; }
        public string VERBAND { get; private set; }
        public string VERDICHTKONTO { get; private set; }
        public string VERSICHERUNGSNR { get; private set; }
        public string VERSICHERUNG { get; private set; }
        public string WEBADRESSE { get; private set; }
        public string ZAHLUNGSART { get; private set; }
        public int ZAHLSL { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }

        public string Konto_KurzBez { get; private set; }

        /// <summary>
        /// Returns null when the fiscal year cannot be found, otherwise a list of the rows not yet
        /// written. After a successful final insert this is a fresh empty list, so callers normally
        /// get an empty list while the data already sits in the database. If the final insert
        /// throws, the unsent rows are returned. The SQL connection settings are taken from
        /// faktoren.
        /// </summary>
        public List<IDataItem> GetKreditoren(GallaNex gallaNex,
                                            AddBOManager addBOManager,
                                            Faktoren faktoren)
        {
            List<IDataItem> list = new List<IDataItem>();
            AddProject fibuProject;
            Addison.Connect.ABasic.IAddMandant mandant;
            AddFibuProjectImp addFibuProjectImp;
            RwKreditorkonten pBase = new RwKreditorkonten();
            RwFibuKonto pSource = new RwFibuKonto();
            RwFibuWJ pTarget = new RwFibuWJ();
            // Looks up the client by number; only the presence of its Fibu project decides whether
            // any accounts are read.
            mandant = addBOManager[faktoren.MandantNummer];
            fibuProject = mandant.GetFibuProject;
            if (fibuProject != null)
            {
                Addison.Connect.AFibu.IAddGeschaeftspartner geschaeftspartner;
                RwPersKontoData rwPersonenKontoData;

                // A separate project object is attached to the same client number, and the fiscal
                // year is searched with JahrVon's month and year.
                addFibuProjectImp = new AddFibuProjectImp();
                addFibuProjectImp.AttachMandantenNr(faktoren.MandantNummer);
                pTarget = addFibuProjectImp.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                // A start year up to 1899, or no matching fiscal year, gives null. When the client
                // has no Fibu project, an empty list is returned instead.
                if (faktoren.JahrVon.Year > 1899 && pTarget != null)
                {
                    pBase = pTarget.m_Kreditorkonten;
                    // GetFirst and GetNext on pBase form the cursor; the loop ends when GetNext
                    // returns null.
                    pSource = pBase.GetFirst;

                    // The four SQL settings are passed through Profile.Base64Decode once here and
                    // reused for every batch insert.
                    string SqlServer = Profile.Base64Decode(faktoren.SqlServer);
                    string SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
                    string SqlUser = Profile.Base64Decode(faktoren.SqlUser);
                    string SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

                    while (pSource != null)
                    {
                        // Business partner and personal-account data may each be null. Each branch
                        // below checks for that, and fields whose source is missing keep their
                        // defaults.
                        geschaeftspartner = pSource.GetGP;
                        rwPersonenKontoData = pSource.m_pPersonenKontoData;
                        StammKreditoren dataLine = new StammKreditoren();
                        dataLine.Mandant = faktoren.MandantNummer;
                        // Any exception in this block skips the rest of the record. If it happens
                        // before list.Add, the account is not exported, and the loop still goes on
                        // with the next account.
                        try
                        {
                            dataLine.KONTO = pSource.m_KontoNr;
                            // BEZEICHNUNG is not null-checked like the fields below. A null value
                            // throws and drops this record into the catch. Longer texts keep their
                            // first 250 characters, so 300 characters become 250.
                            dataLine.KURZBEZ = Statics.Truncate(pSource.m_Kurzbezeichnung, 250);
                            dataLine.BEZEICHNUNG = pSource.m_Name;
                            if (Convert.ToInt64(dataLine.BEZEICHNUNG.Length) > 250)
                                dataLine.BEZEICHNUNG = dataLine.BEZEICHNUNG.Substring(0, 250);
                            // Name, salutation and country fields go through SafeGet, so a null or
                            // throwing property gives an empty string. The three postbox fields
                            // are read directly and may end up null.
                            if (geschaeftspartner != null)
                            {
                                dataLine.BEZEICHNUNG2 = SafeGet(() => geschaeftspartner.m_Name2);
                                dataLine.BEZEICHNUNG3 = SafeGet(() => geschaeftspartner.m_Name3);
                                dataLine.ANREDE = SafeGet(() => geschaeftspartner.m_Anrede);
                                dataLine.BRIEFANREDE = SafeGet(() => geschaeftspartner.m_Briefanrede);
                                dataLine.GRUSSFORMEL = SafeGet(() => geschaeftspartner.m_Grussformel);
                                dataLine.LAND = SafeGet(() => geschaeftspartner.m_Staat);
                                dataLine.PLZPOSTFACH = geschaeftspartner.m_PLZPostfach;
                                dataLine.PLZ_GROSS = geschaeftspartner.m_PLZGrossempf;
                                dataLine.POSTFACH = geschaeftspartner.m_Postfach;
                            }
                            else
                            {
                                // Without a business partner these six fields are set to empty
                                // strings; the postbox fields keep their string.Empty
                                // initialisers.
                                dataLine.BEZEICHNUNG2 = string.Empty;
                                dataLine.BEZEICHNUNG3 = string.Empty;
                                dataLine.ANREDE = string.Empty;
                                dataLine.BRIEFANREDE = string.Empty;
                                dataLine.GRUSSFORMEL = string.Empty;
                                dataLine.LAND = string.Empty;
                            }
                            if (rwPersonenKontoData != null)
                            {
                                dataLine.ANSPRECHPARTNER = rwPersonenKontoData.m_Ansprechpartner;
                                dataLine.STRASSE = rwPersonenKontoData.m_Strasse;
                                // Each of these text fields is cut to 250 characters when longer,
                                // and null or empty values pass through unchanged. For example, a
                                // 260-character street keeps its first 250 characters.
                                if (!string.IsNullOrEmpty(dataLine.STRASSE))
                                    if (Convert.ToInt64(dataLine.STRASSE.Length) > 250)
                                        dataLine.STRASSE = dataLine.STRASSE.Substring(0, 250);
                                dataLine.ORT = rwPersonenKontoData.m_Ort;
                                if (!string.IsNullOrEmpty(dataLine.ORT))
                                    if (Convert.ToInt64(dataLine.ORT.Length) > 250)
                                        dataLine.ORT = dataLine.ORT.Substring(0, 250);
                                dataLine.TELEFON1 = rwPersonenKontoData.get_m_Telefon(1);
                                if (!string.IsNullOrEmpty(dataLine.TELEFON1))
                                    if (Convert.ToInt64(dataLine.TELEFON1.Length) > 250)
                                        dataLine.TELEFON1 = dataLine.TELEFON1.Substring(0, 250);
                                dataLine.TELEFON2 = rwPersonenKontoData.get_m_Telefon(2);
                                if (!string.IsNullOrEmpty(dataLine.TELEFON2))
                                    if (Convert.ToInt64(dataLine.TELEFON2.Length) > 250)
                                        dataLine.TELEFON2 = dataLine.TELEFON2.Substring(0, 250);
                                dataLine.MOBIL = rwPersonenKontoData.m_Autotelefon;
                                if (!string.IsNullOrEmpty(dataLine.MOBIL))
                                    if (Convert.ToInt64(dataLine.MOBIL.Length) > 250)
                                        dataLine.MOBIL = dataLine.MOBIL.Substring(0, 250);
                                dataLine.TELEFAX = rwPersonenKontoData.m_Fax;
                                if (!string.IsNullOrEmpty(dataLine.TELEFAX))
                                    if (Convert.ToInt64(dataLine.TELEFAX.Length) > 250)
                                        dataLine.TELEFAX = dataLine.TELEFAX.Substring(0, 250);
                                dataLine.DFUE = rwPersonenKontoData.m_DFUE;
                                if (!string.IsNullOrEmpty(dataLine.DFUE))
                                    if (Convert.ToInt64(dataLine.DFUE.Length) > 250)
                                        dataLine.DFUE = dataLine.DFUE.Substring(0, 250);
                                dataLine.EMAIL = rwPersonenKontoData.m_Email;
                                if (!string.IsNullOrEmpty(dataLine.EMAIL))
                                    if (Convert.ToInt64(dataLine.EMAIL.Length) > 250)
                                        dataLine.EMAIL = dataLine.EMAIL.Substring(0, 250);
                                dataLine.WEBADRESSE = rwPersonenKontoData.m_Webadresse;
                                if (!string.IsNullOrEmpty(dataLine.WEBADRESSE))
                                    if (Convert.ToInt64(dataLine.WEBADRESSE.Length) > 250)
                                        dataLine.WEBADRESSE = dataLine.WEBADRESSE.Substring(0, 250);
                                // USTID, STEUERNUMMER and KUNDENNUMMER are copied without a length
                                // limit.
                                dataLine.USTID = rwPersonenKontoData.m_USTID;
                                dataLine.STEUERNUMMER = rwPersonenKontoData.m_Steuernummer;
                                dataLine.BRANCHE = rwPersonenKontoData.m_Branche;
                                if (!string.IsNullOrEmpty(dataLine.BRANCHE))
                                    if (Convert.ToInt64(dataLine.BRANCHE.Length) > 250)
                                        dataLine.BRANCHE = dataLine.BRANCHE.Substring(0, 250);
                                dataLine.KUNDENNUMMER = rwPersonenKontoData.m_Kundennummer;
                                dataLine.BUCHUNGSTEXT = rwPersonenKontoData.m_BuchungstextVorschlag;
                                // BUCHUNGSTEXT allows 254 characters instead of 250. Count()
                                // counts characters just like Length, so a 300-character text is
                                // cut to 254.
                                if (!string.IsNullOrEmpty(dataLine.BUCHUNGSTEXT))
                                    if (dataLine.BUCHUNGSTEXT.Count() > 254)
                                        dataLine.BUCHUNGSTEXT = dataLine.BUCHUNGSTEXT.Substring(0, 254);
                                // Free fields are overwritten only when the source value is
                                // non-null, so a null value leaves string.Empty in place.
                                if (rwPersonenKontoData.m_FreiesFeld1 != null)
                                    dataLine.FREIESFELD1 = rwPersonenKontoData.m_FreiesFeld1;
                                if (rwPersonenKontoData.m_FreiesFeld2 != null)
                                    dataLine.FREIESFELD2 = rwPersonenKontoData.m_FreiesFeld2;
                                if (rwPersonenKontoData.m_FreiesFeld3 != null)
                                    dataLine.FREIESFELD3 = rwPersonenKontoData.m_FreiesFeld3;
                                if (rwPersonenKontoData.m_FreiesFeld4 != null)
                                    dataLine.FREIESFELD4 = rwPersonenKontoData.m_FreiesFeld4;
                                if (rwPersonenKontoData.m_FreiesFeld5 != null)
                                    dataLine.FREIESFELD5 = rwPersonenKontoData.m_FreiesFeld5;
                            }
                            // Insurance, association and note fields come from the account itself
                            // and are filled even when personal-account data is missing.
                            dataLine.VERSICHERUNGSNR = pSource.m_VersicherungsNr;
                            dataLine.VERSICHERUNG = pSource.m_NameVersicherer;
                            dataLine.VERBANDSNR = pSource.m_VerbandsNr;
                            dataLine.VERBAND = pSource.m_Verband;
                            dataLine.MITGLIEDSNR = pSource.m_MitgliedsNr;
                            dataLine.HINWEIS = pSource.m_Hinweis;
                            // Second pass over the same personal-account data, covering the
                            // postcode, three bank slots and the keys. In the bank slots, indexed
                            // 1 to 3, only the bank name is truncated; IBAN and SWIFT are not.
                            // Without personal-account data all of these stay null or 0.
                            if (rwPersonenKontoData != null)
                            {
                                dataLine.PLZ = rwPersonenKontoData.m_PLZ;
                                dataLine.BANKNAME1 = rwPersonenKontoData.get_m_Bankname(1);
                                if (!string.IsNullOrEmpty(dataLine.BANKNAME1))
                                    if (Convert.ToInt64(dataLine.BANKNAME1.Length) > 250)
                                        dataLine.BANKNAME1 = dataLine.BANKNAME1.Substring(0, 250);
                                dataLine.IBAN1 = rwPersonenKontoData.get_m_IBAN(1);
                                dataLine.SWIFT1 = rwPersonenKontoData.get_m_SWIFT(1);
                                dataLine.BANKNAME2 = rwPersonenKontoData.get_m_Bankname(2);
                                if (!string.IsNullOrEmpty(dataLine.BANKNAME2))
                                    if (Convert.ToInt64(dataLine.BANKNAME2.Length) > 250)
                                        dataLine.BANKNAME2 = dataLine.BANKNAME2.Substring(0, 250);
                                dataLine.IBAN2 = rwPersonenKontoData.get_m_IBAN(2);
                                dataLine.SWIFT2 = rwPersonenKontoData.get_m_SWIFT(2);
                                dataLine.BANKNAME3 = rwPersonenKontoData.get_m_Bankname(3);
                                if (!string.IsNullOrEmpty(dataLine.BANKNAME3))
                                    if (Convert.ToInt64(dataLine.BANKNAME3.Length) > 250)
                                        dataLine.BANKNAME3 = dataLine.BANKNAME3.Substring(0, 250);
                                dataLine.IBAN3 = rwPersonenKontoData.get_m_IBAN(3);
                                dataLine.SWIFT3 = rwPersonenKontoData.get_m_SWIFT(3);
                                dataLine.VERDICHTKONTO = rwPersonenKontoData.m_VerdichtungsKontp;
                                dataLine.ZAHLUNGSART = rwPersonenKontoData.m_Zahlungsart;
                                dataLine.MAHNKONTO = rwPersonenKontoData.m_KontoMahnen;
                                dataLine.MISCHKONTO = rwPersonenKontoData.m_MischKonto;
                                dataLine.DIVERSES = rwPersonenKontoData.m_DiversesKonto;
                                dataLine.SPRACHSCHLUESSEL = rwPersonenKontoData.m_Sprachschluessel;
                                // The indexer with 1, 2 and 3 supplies the three sort keys.
                                dataLine.SORTSL1 = rwPersonenKontoData[1];
                                dataLine.SORTSL2 = rwPersonenKontoData[2];
                                dataLine.SORTSL3 = rwPersonenKontoData[3];
                                dataLine.STEUERSL = rwPersonenKontoData.m_Steuerschluessel;
                                dataLine.KONTIERHILFE = rwPersonenKontoData.m_Kontierungshilfe;
                                dataLine.ZAHLSL = rwPersonenKontoData.m_Zahlungskondition;
                            }
                            dataLine.GESPERRT = pSource.m_Gesperrt;
                            dataLine.KREDITLIMIT = pSource.m_Kreditlimit;
                            dataLine.KREDITLIMITVERSICHERT = pSource.m_KreditlimitVersichert;
                            dataLine.KOST1EiNGABE = pSource.m_Kost1EingabePflicht;
                            dataLine.KOST2EINGABE = pSource.m_Kost2EingabePflicht;
                            dataLine.OrgIdName = faktoren.OrgIdName;
                            // MandantId joins OrgIdName and the client number with an underscore,
                            // so "Org" and 5 give "Org_5".
                            dataLine.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                            // WjId and Wirtschaftsjahr use ToShortDateString, so their text
                            // follows the current culture. WjId is, for example, "Org_5_" followed
                            // by the JahrVon and JahrBis short dates joined with "-".
                            dataLine.WjId = String.Format("{0}_{1}_{2}-{3}",faktoren.OrgIdName, dataLine.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                            dataLine.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                            // Taken per record, so rows of one run can carry slightly different
                            // export times.
                            dataLine.Exportdatum = DateTime.Now;
                            dataLine.WirtschaftsjahrAnfang = faktoren.JahrVon;
                            // Combined display key: KONTO "70001" and KURZBEZ "Lieferant" give
                            // "70001 - Lieferant", cut to 250 characters if longer.
                            dataLine.Konto_KurzBez = dataLine.KONTO + " - " + dataLine.KURZBEZ;
                            if (!string.IsNullOrEmpty(dataLine.Konto_KurzBez))
                                if (Convert.ToInt64(dataLine.Konto_KurzBez.Length) > 250)
                                    dataLine.Konto_KurzBez = dataLine.Konto_KurzBez.Substring(0, 250);


                            list.Add(dataLine);

                            // A flush needs both conditions. With a batch size of 1000, the insert
                            // fires when the 1001st row is added. With batching off, every row
                            // stays in memory until the final insert. If the insert throws, the
                            // catch below logs it under the current account, the list keeps its
                            // rows, and the next record tries the flush again.
                            if (list.Count > Statics.BatchSizeValueInsert)
                                if (Statics.BatchSizeAktiviert)
                                {
                                    BulkInsert2 bulkInsert = new BulkInsert2();
                                    bulkInsert.database = SqlDbo;
                                    bulkInsert.user = SqlUser;
                                    bulkInsert.password = SqlPassword;
                                    bulkInsert.server = SqlServer;

                                    bulkInsert.BulkInsert_To_SqlDatabase(list, "StammKreditoren");
                                    // Replacing the list with a new instance starts the next batch
                                    // empty, so rows already sent are not sent a second time.
                                    list.TrimExcess();
                                    list.Clear();
                                    list = null;
                                    list = new List<IDataItem>();
                                }

                        }
                        catch (Exception ex)
                        {
                            // KONTO in the message is null when the failure happened before the
                            // account number was set.
                            ErrorLogger.Log($"Fehler beim Lesen des Kreditorenkontos (Mandant {faktoren.MandantNummer}, Konto {dataLine.KONTO}): ", ex);
                        }
                        // The release runs after the try/catch, so the COM references of this
                        // iteration are dropped on both success and failure. pSource is released
                        // last, and the next element comes from pBase, not from the released
                        // object.
                        if (geschaeftspartner != null)
                            if (System.Runtime.InteropServices.Marshal.IsComObject(geschaeftspartner)) System.Runtime.InteropServices.Marshal.ReleaseComObject(geschaeftspartner);
                        if (rwPersonenKontoData != null)
                            if (System.Runtime.InteropServices.Marshal.IsComObject(rwPersonenKontoData)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwPersonenKontoData);
                        if (System.Runtime.InteropServices.Marshal.IsComObject(pSource)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pSource);
                        pSource = pBase.GetNext;
                    }

                    // Sends the rows left after the loop. That is every row when batching is off,
                    // or the remainder below the batch threshold when it is on.
                    if (list?.Count > 0)
                        try
                        {

                            BulkInsert2 bulkInsert = new BulkInsert2();
                            bulkInsert.database = SqlDbo;
                            bulkInsert.user = SqlUser;
                            bulkInsert.password = SqlPassword;
                            bulkInsert.server = SqlServer;

                            bulkInsert.BulkInsert_To_SqlDatabase(list, "StammKreditoren");
                            list.TrimExcess();
                            list.Clear();
                            list = null;
                            // From here on the method returns this new, empty list.
                            list = new List<IDataItem>();
                        }
                        catch (Exception ex)
                        {
                            // On failure the list still holds the unsent rows, and they are
                            // returned to the caller.
                            ErrorLogger.Log($"Fehler beim finalen Insert der Kreditoren (Mandant {faktoren.MandantNummer}): ", ex);
                        }
                }
                else
                {
                    return null;
                }
            }
            return list;
        }

        /// <summary>
        /// Reads a COM property through a delegate, so a null result or any exception becomes an
        /// empty string. This keeps one unreadable field from discarding the whole record.
        /// </summary>
        private static string SafeGet(Func<string> getter)
        {
            try { return getter() ?? string.Empty; }
            catch (Exception) { return string.Empty; }
        }

        /// <summary>
        /// These properties start as string.Empty, so they are null only when null is assigned, as
        /// can happen with the postbox fields copied from a business partner.
        /// </summary>
        public string ANREDE { get; private set; } = string.Empty;
        public string BEZEICHNUNG { get; private set; } = string.Empty;
        public string BEZEICHNUNG2 { get; private set; } = string.Empty;
        public string BEZEICHNUNG3 { get; private set; } = string.Empty;
        public string BRIEFANREDE { get; private set; } = string.Empty;
        public string FREIESFELD1 { get; private set; } = string.Empty;
        public string FREIESFELD2 { get; private set; } = string.Empty;
        public string FREIESFELD3 { get; private set; } = string.Empty;
        public string FREIESFELD4 { get; private set; } = string.Empty;
        public string FREIESFELD5 { get; private set; } = string.Empty;
        public string GRUSSFORMEL { get; private set; } = string.Empty;
        public string LAND { get; private set; } = string.Empty;
        public string PLZ_GROSS { get; private set; } = string.Empty;
        public string PLZPOSTFACH { get; private set; } = string.Empty;
        public string POSTFACH { get; private set; } = string.Empty;
    }
}
