/*
 * Exports the debtor accounts of one Mandant and fiscal year from the accounting COM interfaces
 * into the StammDebitoren SQL table. GetDebitoren opens the Mandant's fiscal project, looks up the
 * fiscal year by JahrVon's month and year, and walks the debtor accounts with GetFirst and
 * GetNext. For each account it copies values from the account, its business partner and its
 * personal account data into a new StammDebitoren, limiting many strings to 250 characters, and
 * adds the row to a buffer. The buffer is bulk-inserted in batches when batching is switched on,
 * and once more at the end. COM references are released after each account.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    #region Using directives

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using Addison.Connect.ABasic;
    using Addison.Connect.AFibu;
    using System.Security.Policy;
    using System.Security.AccessControl;
    using TelroVo.DataCube.Parameter;

    #endregion

    /// <summary>
    /// POCO-Klasse für Debitoren-Stammdaten
    /// </summary>
    public class StammDebitoren : IDataItem
    {
        /// <summary>
        /// Client number, copied from faktoren.MandantNummer for every row.
        /// </summary>
        public int Mandant { get; private set; }
        public string ANREDE { get; private set; }
        public string ANSPRECHPARTNER { get; private set; }
        public string BANKNAME1 { get; private set; }

        public string BANKNAME2 { get; private set; }

        public string BANKNAME3 { get; private set; }

        public string BRANCHE { get; private set; }

        public string BUCHUNGSTEXT { get; private set; }

        public string DFUE { get; private set; }

        /// <summary>
        /// DIVERSES, MAHNKONTO, MISCHKONTO, SPRACHSCHLUESSEL, SORTSL1 to SORTSL3 and ZAHLSL come
        /// from the personal account data and stay 0 when that data is null.
        /// </summary>
        public int DIVERSES { get; private set; }

        public string EMAIL { get; private set; }

        public int GESPERRT { get; private set; }

        public string HINWEIS { get; private set; }

        public string IBAN1 { get; private set; }

        public string IBAN2 { get; private set; }

        public string IBAN3 { get; private set; }

        public string KONTO { get; private set; }

        public string KONTIERHILFE { get; private set; }

        public string KURZBEZ { get; private set; }

        public string KUNDENNUMMER { get; private set; }

        public decimal KREDITLIMIT { get; private set; }

        public decimal KREDITLIMITVERSICHERT { get; private set; }

        public int KOST1EiNGABE { get; private set; }

        public int KOST2EINGABE { get; private set; }

        public int MAHNKONTO { get; private set; }

        public int MISCHKONTO { get; private set; }

        public string MITGLIEDSNR { get; private set; }

        public string MOBIL { get; private set; }

        public int SORTSL1 { get; private set; }

        public int SORTSL2 { get; private set; }

        public int SORTSL3 { get; private set; }

        public int SPRACHSCHLUESSEL { get; private set; }
        public string STRASSE { get; private set; }

        public string STEUERSL { get; private set; }

        public string STEUERNUMMER { get; private set; }

        public string SWIFT1 { get; private set; }

        public string SWIFT2 { get; private set; }

        public string SWIFT3 { get; private set; }

        public string TELEFON1 { get; private set; }

        public string TELEFON2 { get; private set; }

        public string TELEFAX { get; private set; }

        public string USTID { get; private set; }

        public string VERBAND { get; private set; }

        public string VERBANDSNR { get; private set; }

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
        /// <summary>
        /// Set per row during export. There is no initializer, so an unfilled instance holds
        /// DateTime's default.
        /// </summary>
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// From here on, string properties default to empty, so they stay non-null when the
        /// business partner or personal account data is missing. The string properties above have
        /// no initializer and stay null in that case.
        /// </summary>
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

        public string ORT { get; private set; } = string.Empty;

        public string PLZ { get; private set; } = string.Empty;

        public string PLZ_GROSS { get; private set; } = string.Empty;

        public string POSTFACH { get; private set; } = string.Empty;

        public string PLZPOSTFACH { get; private set; } = string.Empty;
        /// <summary>
        /// Account number and short name joined by " - ", then limited to 250 characters.
        /// </summary>
        public string Konto_KurzBez { get; private set; } = string.Empty;

        /// <summary>
        /// Returns null when JahrVon's year is before 1900 or no fiscal year is found. If the
        /// Mandant has no fiscal project, nothing is read and an empty list comes back. Otherwise
        /// the list is empty after a successful final insert and holds rows only if that insert
        /// failed.
        /// </summary>
        public List<IDataItem> GetDebitoren(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> dataItems = new List<IDataItem>();

            AddProject myProject;
            IAddMandant myMandant;
            IAddGeschaeftspartner geschaeftspartner;
            AddFibuProjectImp myFibuProject;
            // These starting values are overwritten before use. Only the per-account COM objects
            // are released below.
            RwDebitorkonten myRwDebitorkonten = new RwDebitorkonten();
            RwFibuKonto myRwFibuKonto = new RwFibuKonto();
            RwPersKontoData myRwPersKontoData;
            RwFibuWJ myRwFibuWJ = new RwFibuWJ();

            // The manager is indexed by client number. Its fiscal project is only checked for
            // null; the reading itself goes through a new AddFibuProjectImp attached to the same
            // number.
            myMandant = addBOManager[faktoren.MandantNummer];
            myProject = myMandant.GetFibuProject;

            if (myProject != null)
            {
                myFibuProject = new AddFibuProjectImp();
                myFibuProject.AttachMandantenNr(faktoren.MandantNummer);
                // JahrBis plays no part in the lookup; it is used only in the text keys below.
                myRwFibuWJ = myFibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                // The year check runs after the search. E.g. JahrVon left at DateTime.MinValue
                // (year 1) leads to the null return below.
                if (faktoren.JahrVon.Year > 1899 && myRwFibuWJ != null)
                {
                    myRwDebitorkonten = myRwFibuWJ.m_Debitorkonten;
                    // GetFirst starts the enumeration and GetNext at the end of the loop advances
                    // it. A null result ends the loop.
                    myRwFibuKonto = myRwDebitorkonten.GetFirst;

                    // Connection values are decoded once and reused for every batch and for the
                    // final insert.
                    var sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                    var sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
                    var sqlUser = Profile.Base64Decode(faktoren.SqlUser);
                    var sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

                    while (myRwFibuKonto != null)
                    {
                        // A fresh row is made per account. It is added only if every step before
                        // the add succeeds.
                        var objDebitor = new StammDebitoren();
                        objDebitor.Mandant = faktoren.MandantNummer;

                        // Either of these may be null, and each use below checks for that.
                        geschaeftspartner = myRwFibuKonto.GetGP;
                        myRwPersKontoData = myRwFibuKonto.m_pPersonenKontoData;

                        try
                        {
                            objDebitor.KONTO = myRwFibuKonto.m_KontoNr;
                            objDebitor.KURZBEZ = Statics.Truncate(myRwFibuKonto.m_Kurzbezeichnung, 250);
                            objDebitor.BEZEICHNUNG = myRwFibuKonto.m_Name;
                            // Keeps the first 250 characters, e.g. a 300-character name keeps
                            // characters 0 to 249. A null m_Name throws here; the catch logs it
                            // and the account is not exported.
                            if (Convert.ToInt64(objDebitor.BEZEICHNUNG.Length) > 250)
                            {
                                objDebitor.BEZEICHNUNG = objDebitor.BEZEICHNUNG.Substring(0, 250);
                            }
                            // 10.06.2025 Weil Fehlermeldung "Die Laufzeitumgebung DCOM hat das Schnittstellenmember "IAddGeschaeftspartner.m_Name2" nicht erhalten."
                            if (geschaeftspartner != null)
                            {

                                // SafeGet turns a throwing or null COM read into an empty string,
                                // so one failing member does not drop the whole account.
                                objDebitor.BEZEICHNUNG2 = SafeGet(() => geschaeftspartner.m_Name2);
                                objDebitor.BEZEICHNUNG3 = SafeGet(() => geschaeftspartner.m_Name3);
                                objDebitor.ANREDE = SafeGet(() => geschaeftspartner.m_Anrede);
                                objDebitor.BRIEFANREDE = SafeGet(() => geschaeftspartner.m_Briefanrede);
                                objDebitor.GRUSSFORMEL = SafeGet(() => geschaeftspartner.m_Grussformel);
                                objDebitor.LAND = SafeGet(() => geschaeftspartner.m_Staat);
                                // These three are read without SafeGet, so an exception here goes
                                // to the catch and the account is skipped. A null result
                                // overwrites the empty-string default.
                                objDebitor.PLZPOSTFACH = geschaeftspartner.m_PLZPostfach;
                                objDebitor.PLZ_GROSS = geschaeftspartner.m_PLZGrossempf;
                                objDebitor.POSTFACH = geschaeftspartner.m_Postfach;
                            }
                            else
                            {
                                // With no business partner, the name, salutation and country
                                // fields become empty strings. PLZPOSTFACH, PLZ_GROSS and POSTFACH
                                // keep their empty defaults.
                                objDebitor.BEZEICHNUNG2 = string.Empty;
                                objDebitor.BEZEICHNUNG3 = string.Empty;
                                objDebitor.ANREDE = string.Empty;
                                objDebitor.BRIEFANREDE = string.Empty;
                                objDebitor.GRUSSFORMEL = string.Empty;
                                objDebitor.LAND = string.Empty;
                            }
                            if (myRwPersKontoData != null)
                            {
                                objDebitor.ANSPRECHPARTNER = myRwPersKontoData.m_Ansprechpartner;
                                objDebitor.STRASSE = myRwPersKontoData.m_Strasse;

                                // The same 250-character limit as the name, applied only to
                                // non-empty values, so null stays null. This pattern repeats for
                                // the contact fields below.
                                if (!string.IsNullOrEmpty(objDebitor.STRASSE))
                                {
                                    if (Convert.ToInt64(objDebitor.STRASSE.Length) > 250)
                                    {
                                        objDebitor.STRASSE = objDebitor.STRASSE.Substring(0, 250);
                                    }
                                }
                                objDebitor.ORT = myRwPersKontoData.m_Ort;
                                if (!string.IsNullOrEmpty(objDebitor.ORT))
                                {
                                    if (Convert.ToInt64(objDebitor.ORT.Length) > 250)
                                    {
                                        objDebitor.ORT = objDebitor.ORT.Substring(0, 250);
                                    }
                                }

                                // Telephone numbers 1 and 2 come from an indexed getter, and each
                                // is limited on its own.
                                objDebitor.TELEFON1 = myRwPersKontoData.get_m_Telefon(1);
                                if (!string.IsNullOrEmpty(objDebitor.TELEFON1))
                                {
                                    if (Convert.ToInt64(objDebitor.TELEFON1.Length) > 250)
                                    {
                                        objDebitor.TELEFON1 = objDebitor.TELEFON1.Substring(0, 250);
                                    }
                                }
                                objDebitor.TELEFON2 = myRwPersKontoData.get_m_Telefon(2);
                                if (!string.IsNullOrEmpty(objDebitor.TELEFON2))
                                {
                                    if (Convert.ToInt64(objDebitor.TELEFON2.Length) > 250)
                                    {
                                        objDebitor.TELEFON2 = objDebitor.TELEFON2.Substring(0, 250);
                                    }
                                }
                                objDebitor.MOBIL = myRwPersKontoData.m_Autotelefon;
                                if (!string.IsNullOrEmpty(objDebitor.MOBIL))
                                {
                                    if (Convert.ToInt64(objDebitor.MOBIL.Length) > 250)
                                    {
                                        objDebitor.MOBIL = objDebitor.MOBIL.Substring(0, 250);
                                    }
                                }
                                objDebitor.TELEFAX = myRwPersKontoData.m_Fax;
                                if (!string.IsNullOrEmpty(objDebitor.TELEFAX))
                                {
                                    if (Convert.ToInt64(objDebitor.TELEFAX.Length) > 250)
                                    {
                                        objDebitor.TELEFAX = objDebitor.TELEFAX.Substring(0, 250);
                                    }
                                }
                                objDebitor.DFUE = myRwPersKontoData.m_DFUE;
                                if (!string.IsNullOrEmpty(objDebitor.DFUE))
                                {
                                    if (Convert.ToInt64(objDebitor.DFUE.Length) > 250)
                                    {
                                        objDebitor.DFUE = objDebitor.DFUE.Substring(0, 250);
                                    }
                                }
                                objDebitor.EMAIL = myRwPersKontoData.m_Email;
                                if (!string.IsNullOrEmpty(objDebitor.EMAIL))
                                {
                                    if (Convert.ToInt64(objDebitor.EMAIL.Length) > 250)
                                    {
                                        objDebitor.EMAIL = objDebitor.EMAIL.Substring(0, 250);
                                    }
                                }
                                objDebitor.WEBADRESSE = myRwPersKontoData.m_Webadresse;
                                if (!string.IsNullOrEmpty(objDebitor.WEBADRESSE))
                                {
                                    if (Convert.ToInt64(objDebitor.WEBADRESSE.Length) > 250)
                                    {
                                        objDebitor.WEBADRESSE = objDebitor.WEBADRESSE.Substring(0, 250);
                                    }
                                }
                                // USTID, STEUERNUMMER and KUNDENNUMMER are copied with no length
                                // limit.
                                objDebitor.USTID = myRwPersKontoData.m_USTID;
                                objDebitor.STEUERNUMMER = myRwPersKontoData.m_Steuernummer;
                                objDebitor.BRANCHE = myRwPersKontoData.m_Branche;
                                if (!string.IsNullOrEmpty(objDebitor.BRANCHE))
                                {
                                    if (Convert.ToInt64(objDebitor.BRANCHE.Length) > 250)
                                    {
                                        objDebitor.BRANCHE = objDebitor.BRANCHE.Substring(0, 250);
                                    }
                                }
                                objDebitor.KUNDENNUMMER = myRwPersKontoData.m_Kundennummer;
                                objDebitor.BUCHUNGSTEXT = myRwPersKontoData.m_BuchungstextVorschlag;
                                if (!string.IsNullOrEmpty(objDebitor.BUCHUNGSTEXT))
                                {
                                    // This field uses a 254-character limit. Count() over the
                                    // string's characters gives the same number as Length.
                                    if (objDebitor.BUCHUNGSTEXT.Count() > 254)
                                    {
                                        objDebitor.BUCHUNGSTEXT = objDebitor.BUCHUNGSTEXT.Substring(0, 254);
                                    }
                                }

                                // A free field is overwritten only when its source is non-null, so
                                // a null source leaves the empty-string default.
                                if (myRwPersKontoData.m_FreiesFeld1 != null)
                                {
                                    objDebitor.FREIESFELD1 = myRwPersKontoData.m_FreiesFeld1;
                                }

                                if (myRwPersKontoData.m_FreiesFeld2 != null)
                                {
                                    objDebitor.FREIESFELD2 = myRwPersKontoData.m_FreiesFeld2;
                                }

                                if (myRwPersKontoData.m_FreiesFeld3 != null)
                                {
                                    objDebitor.FREIESFELD3 = myRwPersKontoData.m_FreiesFeld3;
                                }

                                if (myRwPersKontoData.m_FreiesFeld4 != null)
                                {
                                    objDebitor.FREIESFELD4 = myRwPersKontoData.m_FreiesFeld4;
                                }

                                if (myRwPersKontoData.m_FreiesFeld5 != null)
                                {
                                    objDebitor.FREIESFELD5 = myRwPersKontoData.m_FreiesFeld5;
                                }
                            }
                            // These come from the account itself and are set whether or not
                            // personal account data exists.
                            objDebitor.VERSICHERUNGSNR = myRwFibuKonto.m_VersicherungsNr;
                            objDebitor.VERSICHERUNG = myRwFibuKonto.m_NameVersicherer;
                            objDebitor.VERBANDSNR = myRwFibuKonto.m_VerbandsNr;
                            objDebitor.VERBAND = myRwFibuKonto.m_Verband;
                            objDebitor.MITGLIEDSNR = myRwFibuKonto.m_MitgliedsNr;
                            objDebitor.HINWEIS = myRwFibuKonto.m_Hinweis;
                            // Second block of personal account data. When it is null, PLZ keeps
                            // its empty default, bank, payment and tax fields stay null, and the
                            // int fields stay 0.
                            if (myRwPersKontoData != null)
                            {
                                objDebitor.PLZ = myRwPersKontoData.m_PLZ;
                                objDebitor.BANKNAME1 = myRwPersKontoData.get_m_Bankname(1);
                                if (!string.IsNullOrEmpty(objDebitor.BANKNAME1))
                                {
                                    if (Convert.ToInt64(objDebitor.BANKNAME1.Length) > 250)
                                    {
                                        objDebitor.BANKNAME1 = objDebitor.BANKNAME1.Substring(0, 250);
                                    }
                                }
                                // IBAN and SWIFT values are copied without a length limit, unlike
                                // the bank names.
                                objDebitor.IBAN1 = myRwPersKontoData.get_m_IBAN(1);
                                objDebitor.SWIFT1 = myRwPersKontoData.get_m_SWIFT(1);
                                objDebitor.BANKNAME2 = myRwPersKontoData.get_m_Bankname(2);
                                if (!string.IsNullOrEmpty(objDebitor.BANKNAME2))
                                {
                                    if (Convert.ToInt64(objDebitor.BANKNAME2.Length) > 250)
                                    {
                                        objDebitor.BANKNAME2 = objDebitor.BANKNAME2.Substring(0, 250);
                                    }
                                }
                                objDebitor.IBAN2 = myRwPersKontoData.get_m_IBAN(2);
                                objDebitor.SWIFT2 = myRwPersKontoData.get_m_SWIFT(2);
                                objDebitor.BANKNAME3 = myRwPersKontoData.get_m_Bankname(3);
                                if (!string.IsNullOrEmpty(objDebitor.BANKNAME3))
                                {
                                    if (Convert.ToInt64(objDebitor.BANKNAME3.Length) > 250)
                                    {
                                        objDebitor.BANKNAME3 = objDebitor.BANKNAME3.Substring(0, 250);
                                    }
                                }
                                objDebitor.IBAN3 = myRwPersKontoData.get_m_IBAN(3);
                                objDebitor.SWIFT3 = myRwPersKontoData.get_m_SWIFT(3);
                                objDebitor.VERDICHTKONTO = myRwPersKontoData.m_VerdichtungsKontp;
                                objDebitor.ZAHLUNGSART = myRwPersKontoData.m_Zahlungsart;
                                // These int flags and keys are copied as the COM layer returns
                                // them, with no range checks.
                                objDebitor.MAHNKONTO = myRwPersKontoData.m_KontoMahnen;
                                objDebitor.MISCHKONTO = myRwPersKontoData.m_MischKonto;
                                objDebitor.DIVERSES = myRwPersKontoData.m_DiversesKonto;
                                objDebitor.SPRACHSCHLUESSEL = myRwPersKontoData.m_Sprachschluessel;
                                // The indexer, called with 1 to 3, supplies the three sort keys.
                                objDebitor.SORTSL1 = myRwPersKontoData[1];
                                objDebitor.SORTSL2 = myRwPersKontoData[2];
                                objDebitor.SORTSL3 = myRwPersKontoData[3];
                                objDebitor.STEUERSL = myRwPersKontoData.m_Steuerschluessel;
                                objDebitor.KONTIERHILFE = myRwPersKontoData.m_Kontierungshilfe;
                                objDebitor.ZAHLSL = myRwPersKontoData.m_Zahlungskondition;
                            }
                            objDebitor.GESPERRT = myRwFibuKonto.m_Gesperrt;
                            objDebitor.KREDITLIMIT = myRwFibuKonto.m_Kreditlimit;
                            objDebitor.KREDITLIMITVERSICHERT = myRwFibuKonto.m_KreditlimitVersichert;
                            objDebitor.KOST1EiNGABE = myRwFibuKonto.m_Kost1EingabePflicht;
                            objDebitor.KOST2EINGABE = myRwFibuKonto.m_Kost2EingabePflicht;

                            objDebitor.OrgIdName = faktoren.OrgIdName;
                            // E.g. OrgIdName "Nord" and client 5 give "Nord_5".
                            objDebitor.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                            // Both dates use ToShortDateString, so the text depends on the current
                            // culture's short date pattern. Every account in one run gets the same
                            // WjId and Wirtschaftsjahr.
                            objDebitor.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, objDebitor.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                            objDebitor.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                            // Export time is taken per account, so rows from one run can differ
                            // slightly.
                            objDebitor.Exportdatum = DateTime.Now;
                            // Holds JahrVon itself, while Wirtschaftsjahr holds its text form.
                            objDebitor.WirtschaftsjahrAnfang = faktoren.JahrVon;

                            // E.g. KONTO "10000" and KURZBEZ "Kunde" give "10000 - Kunde". The
                            // separator is always present, so the emptiness check below never
                            // skips the length limit.
                            objDebitor.Konto_KurzBez = objDebitor.KONTO + " - " + objDebitor.KURZBEZ;

                            if (!string.IsNullOrEmpty(objDebitor.Konto_KurzBez))
                            {
                                if (Convert.ToInt64(objDebitor.Konto_KurzBez.Length) > 250)
                                {
                                    objDebitor.Konto_KurzBez = objDebitor.Konto_KurzBez.Substring(0, 250);
                                }
                            }

                            dataItems.Add(objDebitor);

                            // Runs only when Statics.BatchSizeAktiviert is set and the buffer is
                            // above the limit; with a limit of 1000 the insert runs on the 1001st
                            // row. If the insert throws, the catch logs it and the list is not
                            // cleared, so the next added row tries the whole buffer again.
                            if ((dataItems.Count > Statics.BatchSizeValueInsert) && Statics.BatchSizeAktiviert)  //  Import when limit of xxx is reached  
                            {
                                var bulkInsert2 = new BulkInsert2 { database = sqlDbo, user = sqlUser, password = sqlPassword, server = sqlServer };
                                bulkInsert2.BulkInsert_To_SqlDatabase(dataItems, "StammDebitoren");
                                dataItems.TrimExcess();
                                dataItems.Clear();
                                dataItems = null;
                                dataItems = new List<IDataItem>();
                            }
                        }
                        catch (Exception e)
                        {
                            // Errors are logged per account and the loop carries on. KONTO is null
                            // in the message if reading failed before it was assigned.
                            ErrorLogger.Log($"Fehler beim Lesen des Debitorenkontos (Mandant {faktoren.MandantNummer}, Konto {objDebitor.KONTO}): ", e);
                        }
                        // COM references are released on every pass, after success or failure,
                        // before advancing. The account object is released before GetNext is
                        // called on the collection.
                        if (geschaeftspartner != null) if (Marshal.IsComObject(geschaeftspartner)) Marshal.ReleaseComObject(geschaeftspartner);
                        if (myRwPersKontoData != null) if (Marshal.IsComObject(myRwPersKontoData)) Marshal.ReleaseComObject(myRwPersKontoData);
                        if (Marshal.IsComObject(myRwFibuKonto)) Marshal.ReleaseComObject(myRwFibuKonto);
                        myRwFibuKonto = myRwDebitorkonten.GetNext;
                    }
                    // Inserts the rows left after the loop. If this fails, the error is logged and
                    // the unsaved rows are returned to the caller.
                    if (dataItems?.Count > 0)   //  Insert last  
                    {
                        try
                        {
                            var bulkInsert2 = new BulkInsert2 { database = sqlDbo, user = sqlUser, password = sqlPassword, server = sqlServer };
                            bulkInsert2.BulkInsert_To_SqlDatabase(dataItems, "StammDebitoren");
                            dataItems.TrimExcess();
                            dataItems.Clear();
                            dataItems = null;
                            dataItems = new List<IDataItem>();
                        }
                        catch (Exception e)
                        {
                            ErrorLogger.Log($"Fehler beim finalen Insert der Debitoren (Mandant {faktoren.MandantNummer}): ", e);
                        }
                    }
                }
                else
                {
                    // Null here, unlike the list returned on the other paths, tells the caller
                    // that no fiscal year was found or the start year was before 1900.
                    return null;
                }
            }

            return dataItems;
        } // public List<IDataItem> GetDebitoren

        // Helper für null-sichere COM-Properties
        private static string SafeGet(Func<string> getter)
        {
            // Used for business partner members whose COM read can throw. Null and any exception
            // both become an empty string, so such failures leave no trace.
            try { return getter() ?? string.Empty; }
            catch (Exception) { return string.Empty; }
        }

    } // public class StammDebitoren
} // namespace
