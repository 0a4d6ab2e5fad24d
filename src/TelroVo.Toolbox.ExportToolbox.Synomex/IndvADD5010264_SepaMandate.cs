/*
 * Reads SEPA direct debit mandates for one client through the Addison API and turns debtor
 * accounts into delimited export rows. GetSEPAMandate first loads every mandate of the client into
 * a dictionary keyed by mandate reference. It then walks the debtor accounts of the chosen fiscal
 * year from 10000000 until the next account number reaches 20000000. Each account with a
 * qualifying payment method yields one candidate row per filled IBAN slot, and the row takes its
 * date and validity from the dictionary. Only rows with a non-empty IBAN that are valid are
 * returned. AusgabeHeader and AusgabeAddison then render the header and each row as delimited
 * text.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Klasse zum Auslesen der SEPA-Mandate aus den Debitorenkonten.
    /// </summary>
    public class IndvADD5010264_SepaMandate : IDataItem
    {
        /// <summary>
        /// Both buffers accumulate: AusgabeHeader and AusgabeAddison append to them and never reset
        /// them, so a second call on the same object returns the earlier text followed by a new
        /// copy.
        /// </summary>
        private string AusgabeHeadlines = "";
        private string AusgabeDaten = "";

        /// <summary>
        /// Mandant, Wirtschaftsjahr and Exportdatum have private setters and are filled inside
        /// GetSEPAMandate, and only on rows that are kept.
        /// </summary>
        public int Mandant { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime Exportdatum { get; private set; }
        public string Debitorennummer { get; set; }
        public string SEPA { get; set; }
        public string IBAN { get; set; }
        public string SWIFT { get; set; }
        public string gueltig_ab { get; set; }
        public string Mandatsreferenz { get; set; }
        public string Kundennummer { get; set; }
        /// <summary>
        /// Defaults to false, so a row stays invalid unless its mandate reference is found in the
        /// dictionary with gueltig set to true.
        /// </summary>
        public bool gueltig { get; set; }


        /// <summary>
        /// Liefert den Namen des Exports
        /// </summary>
        /// <returns></returns>
        public string ExportName()
        {
            return "_SEPA_Mandate";
        }

        /// <summary>
        /// Ermittelt alle beim Mandant erfassten gueltigen SEPA-Mandate der Debitoren
        /// </summary>
        /// <param name="steuerung"></param>
        /// <param name="addBOManager"></param>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<IDataItem> GetSEPAMandate(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {

            // Result list; it comes back empty when the client has no Fibu project or no fiscal
            // year is found.
            List<IDataItem> mrSammlung = new List<IDataItem>();
            IAddMandant addisonMandant;
            RwFibuWJ wfjAktiv;




            AddSEPAMandatVerwaltung addSEPAMandatVerwaltung = new AddSEPAMandatVerwaltung();


            int i;
            // Maps each mandate reference to its signature date as a short date string and its
            // validity flag, for lookup while walking the accounts.
            Dictionary<string, SepaMandat> SepaDic = new Dictionary<string, SepaMandat>();



            addisonMandant = addBOManager[faktoren.MandantNummer];
            if (addisonMandant.GetFibuProject != null)
            {
                SepaMandat objSepaRef;
                AddFibuProjectImp projektImp = new AddFibuProjectImp();
                projektImp.AttachMandantenNr(addisonMandant.m_MandantenNr);

                // A start date of 01.01.1900 is treated as "no year chosen" and falls
                // back to the latest fiscal year.
                if (faktoren.JahrVon.Date != new DateTime(1900, 1, 1))
                { 
                    // Takes the fiscal year that contains JahrVon; if there is none, wfjAktiv is
                    // null and nothing is exported.
                    wfjAktiv = projektImp.get_GetWJDate(faktoren.JahrVon);
                }
                else
                {
                    wfjAktiv = projektImp.GetLastWJ;

                }



                if (wfjAktiv != null)
                {
                    // Restricts the GetFirst/GetNext iteration below to the mandates of this
                    // client.
                    addSEPAMandatVerwaltung.SetFilterOnMandant(faktoren.MandantNummer);
                    AddSEPAMandat SepaMandant = addSEPAMandatVerwaltung.GetFirstSEPAMandat();
                    while (SepaMandant != null)
                    {
                        objSepaRef = new SepaMandat();
                        objSepaRef.IBAN = SepaMandant.IBAN;
                        objSepaRef.Datum = SepaMandant.Unterschriftsdatum.ToShortDateString();
                        // Validity is copied from the client's m_IsAktiv flag and not from the
                        // mandate, so all mandates of one client share one value: with m_IsAktiv
                        // equal to 1 every mandate is valid, otherwise none is and no row is
                        // exported.
                        if (addisonMandant.m_IsAktiv == 1)
                        {
                            objSepaRef.gueltig = true;
                        }
                        else
                        {
                            objSepaRef.gueltig = false;
                        }

                        // Add needs each mandate reference to be unique and non-null; a repeated
                        // or null key throws, and since this loop is outside the per-account try,
                        // the exception leaves the method.
                        SepaDic.Add(SepaMandant.MandatReferenz,objSepaRef);

                        SepaMandant = addSEPAMandatVerwaltung.GetNextSEPAMandat();
                    }


                    RwDebitorkonten addFibuDebitorkonten = wfjAktiv.m_Debitorkonten;
                    // Positions the cursor at 10000000 and reads the account found there; only
                    // when there is none does it step once.
                    RwFibuKonto addFibuKonto = addFibuDebitorkonten.get_SearchAndPosKonto("10000000");
                    addFibuKonto = addFibuKonto ?? addFibuDebitorkonten.GetNext;

                    i = 0;
                    while (addFibuKonto != null)
                    {
                        i++;
                        RwPersKontoData persKontoData = addFibuKonto.m_pPersonenKontoData;
                        try
                        {
                            if (persKontoData != null)
                            {
                                // Only these two payment methods qualify, compared ordinally and
                                // case-sensitively; a null m_Zahlungsart throws here and is
                                // handled by the catch below, which skips that account.
                                if (persKontoData.m_Zahlungsart.Equals("Einzugsermächtigung") || persKontoData.m_Zahlungsart.Equals("Abbuchungsverfahren"))
                                {
                                    // j runs from 1 to 4, so four IBAN slots are checked; an
                                    // account with IBANs in slots 1 and 3 yields two separate
                                    // candidate rows.
                                    for (int j = 1; j < 5; j++)
                                    {
                                        if (persKontoData.get_m_IBAN(j) != null)
                                        {
                                            IndvADD5010264_SepaMandate objSEPAMandat = new IndvADD5010264_SepaMandate();

                                            objSEPAMandat.Debitorennummer = addFibuKonto.m_KontoNr;
                                            objSEPAMandat.IBAN = persKontoData.get_m_IBAN(j);
                                            objSEPAMandat.SWIFT = persKontoData.get_m_SWIFT(j);
                                            objSEPAMandat.Kundennummer = persKontoData.m_Kundennummer;

                                            // Either reference being non-null marks the row as
                                            // SEPA; the non-short-circuit | evaluates both
                                            // getters.
                                            if (persKontoData.get_m_SEPAMandatReferenz_Basislastschrift(j) != null | persKontoData.get_m_SEPAMandatReferenz_Firmenlastschrift(j) != null)
                                            {
                                                objSEPAMandat.SEPA = "Ja";

                                                // When both references are set, the Basislastschrift
                                                // reference wins over the Firmenlastschrift one.
                                                if (persKontoData.get_m_SEPAMandatReferenz_Basislastschrift(j) != null)
                                                {
                                                    objSEPAMandat.Mandatsreferenz = persKontoData.get_m_SEPAMandatReferenz_Basislastschrift(j);
                                                }
                                                else
                                                {
                                                    objSEPAMandat.Mandatsreferenz = persKontoData.get_m_SEPAMandatReferenz_Firmenlastschrift(j);
                                                }


                                            }
                                            else
                                            {
                                                // Rows without a reference keep gueltig false and
                                                // are therefore dropped by the validity check below.
                                                objSEPAMandat.SEPA = "Nein";
                                                objSEPAMandat.Mandatsreferenz = "";

                                            } // ende if get_m_SEPAMandatReferenz_Basislastschrift <> null | get_m_SEPAMandatReferenz_Firmenlastschrift <> null

                                            if (objSEPAMandat.SEPA == "Ja")
                                            {
                                                // On a miss, gueltig stays false and gueltig_ab
                                                // stays null, so the row is not exported.
                                                if (SepaDic.TryGetValue(objSEPAMandat.Mandatsreferenz, out objSepaRef))
                                                {
                                                    objSEPAMandat.gueltig_ab = objSepaRef.Datum;
                                                    objSEPAMandat.gueltig = objSepaRef.gueltig;

                                                }
                                              
                                                
                                            }

                                            //Löschkennzeichen
                                            if (objSEPAMandat.IBAN != "")
                                            {
                                                // A row is kept only when its IBAN is non-empty and
                                                // it is valid, and only kept rows get the client
                                                // number, export time and fiscal-year range.
                                                if (objSEPAMandat.gueltig)
                                                {
                                                    objSEPAMandat.Mandant = faktoren.MandantNummer;
                                                    objSEPAMandat.Exportdatum = DateTime.Now;
                                                    // Rendered as the fiscal year's start date, a
                                                    // hyphen, then its end date, both in the current
                                                    // culture's short date format.
                                                    objSEPAMandat.Wirtschaftsjahr = wfjAktiv.m_Beginn.ToShortDateString() + "-" + wfjAktiv.m_Ende.ToShortDateString();
                                                    mrSammlung.Add(objSEPAMandat);
                                                }

                                            } // end if IBAN != ""  

                                            objSEPAMandat = null;

                                        } // ende get_m_IBAN(j) <> null

                                    } // ende for IBAN

                                } // ende if Zahlungsart

                            } // ende if persKontoData <> null

                        }
                        catch (Exception ex1)
                        {
                            // Reports the failing account in a modal message box that blocks until
                            // dismissed, then continues with the next account.
                            System.Windows.Forms.MessageBox.Show("Fehler bei der Erstellung der SEPA-Mandate bei Konto: " + addFibuKonto.m_KontoNr + " \r\n" + ex1.Message);
                        }

                        // The loop ends at the first following account numbered 20000000 or
                        // higher, so 19999999 is still processed and 20000001 stops it;
                        // Convert.ToInt64 runs outside the try, so a non-numeric account number
                        // throws out of the method.
                        addFibuKonto = addFibuDebitorkonten.GetNext;
                        if (addFibuKonto != null)
                        {
                            if (Convert.ToInt64(addFibuKonto.m_KontoNr) >= 20000000)
                            {
                                break;
                            }
                        }
                    } // ende while addFibuKonto <> null

                } // ende wfjAktiv <> null

            } // addFibuProject <> null

            

            return mrSammlung;
        }


        /// <summary>
        /// Ermittelt das Gültigkeitsdatum zu übergebenen IBAN
        /// </summary>
        /// <param name="iban"></param>
        /// <param name="addSEPAMandatVerwaltung"></param>
        /// <returns></returns>
        private string ermittelnSEPAgueltig_ab( string iban, AddSEPAMandatVerwaltung addSEPAMandatVerwaltung)
        {
            // Scans the mandates in whatever filter the manager currently holds and returns the
            // signature date of the first mandate whose IBAN matches exactly, or an empty string
            // when none does.
            AddSEPAMandat oSepaMandat;
            string sDatum = "";

            oSepaMandat = addSEPAMandatVerwaltung.GetFirstSEPAMandat();

            while (oSepaMandat != null)
            {
                if (oSepaMandat.IBAN.Equals(iban))
                {
                    return oSepaMandat.Unterschriftsdatum.ToShortDateString();
                }
                
                oSepaMandat = addSEPAMandatVerwaltung.GetNextSEPAMandat();
            }

            return sDatum;
        }


        /// <summary>
        /// Definiert die Ueberschriftszeile der Exportdatei
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public string AusgabeHeader(Faktoren faktoren)
        {
            // Seven columns, each followed by the delimiter, so the header line ends with a
            // trailing delimiter.
            AusgabeHeadlines = AusgabeHeadlines + "Debitorennummer" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "SEPA" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "IBAN" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "SWIFT" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "gültig ab/Unterschriftsdatum" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Mandatsreferenz" + faktoren.Delimiter;
            AusgabeHeadlines = AusgabeHeadlines + "Kundennummer" + faktoren.Delimiter;


            return AusgabeHeadlines;
        }

        /// <summary>
        /// Definiert die Ausgabezeile der Exportdatei für die Addisonübergabe
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public string AusgabeAddison(Faktoren faktoren)  
		{
            // Fields follow the header's column order; only Mandatsreferenz and Kundennummer are
            // wrapped in double quotes, and quotes inside those values are left as they are.
            AusgabeDaten = AusgabeDaten + Debitorennummer + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + SEPA + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + IBAN + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + SWIFT + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten + gueltig_ab + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten +  "\"" + Mandatsreferenz + "\"" + faktoren.Delimiter;
            AusgabeDaten = AusgabeDaten +  "\"" + Kundennummer + "\"" + faktoren.Delimiter;


            return AusgabeDaten;
        }
    }

    /// <summary>
    /// Holds the data read for one mandate reference in GetSEPAMandate; Datum and gueltig are
    /// copied onto matching export rows.
    /// </summary>
    public class SepaMandat
    {
        public string IBAN { get; set; }
        public string Datum { get; set; }
        public bool gueltig { get; set; }
    }



}
