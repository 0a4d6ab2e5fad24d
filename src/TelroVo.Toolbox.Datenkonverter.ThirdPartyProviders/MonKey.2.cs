/*
 * Imports one client's fiscal-year data from a folder of tab-separated text exports, with quoted
 * fields, into the shared import objects. CanConvert recognises such a folder by its file names.
 * MandantenstammAusWirtschaftsjahr runs before the import: it builds one Mandantenstamm from
 * mandant.txt and takes the year from the name of the single buchungen file. DatenEinlesen then
 * uses the Faktoren settings (import path, fiscal-year start, check flags, account ranges) to pick
 * the year's files by name, reads the chart of accounts first and the three booking files after
 * it. Every reader uses the shared encoding property and skips the header row. Rejected rows go to
 * static notice lists on ThirdPartyProvidersImport and accepted ones to lists on the instance that
 * is passed in.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider: the fixed properties tell the host which options and import
    /// areas apply, and the methods do the recognition and reading.
    /// </summary>
    public class MonKey : IThirdPartyProvider
    {
        public string Aufbereitungsart => "Verrechnungskonto";

        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax-key management are reported as unavailable; the three settable flags
        /// above are filled by the host.
        /// </summary>
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Each Enabled/Checked pair is fixed. Bookings, debitors, creditors, finance and ledger
        /// accounts are preselected and can be toggled. The client is checked but locked. Assets,
        /// open-item lists and balance lists are unchecked and locked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;

        /// <summary>
        /// Fixed answers: no document preparation, free fields and standard account skipping on,
        /// every prefix option off and unchecked, and both prefix values zero.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Without an override, ToString yields the fully qualified type name; callers cut it with
        /// Split('.').Last() to get the bare class name "MonKey".
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Returns true only if the given paths together contain a file name with each of the three
        /// fragments. Names are lowercased first, so "Mandant.txt", "Buchungen2023.txt" and
        /// "Kontenrahmen2023.txt" qualify. One name may satisfy several fragments, and an empty
        /// sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string karteifile_Mandantendatei = "mandant.txt";
            string karteifile_Buchungen = "buchungen";
            string karteifile_Kontenrahmen = "kontenrahmen";
            bool mandant = false;
            bool buchung = false;
            bool kontenrahmen = false;

            foreach (string filename in FremdanbieterInfos)
            {
                // FileInfo is used only to take the name part, so a folder whose name holds a
                // fragment does not count.
                FileInfo fi = new FileInfo(filename);

                if (fi.Name.ToLower().Contains(karteifile_Mandantendatei))
                {
                    mandant = true;
                }
                if (fi.Name.ToLower().Contains(karteifile_Buchungen))
                {
                    buchung = true;
                }
                if (fi.Name.ToLower().Contains(karteifile_Kontenrahmen))
                {
                    kontenrahmen = true;
                }
            }

            if (mandant && buchung && kontenrahmen) 
            { 
                return true; 
            }
            else 
            { 
                return false;
            }
        }



        /// <summary>
        /// Builds a new one-element list with the class name on each call; SetControls matches
        /// against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> providerList = new List<string>();
            providerList.Add(nameof(MonKey));
            return providerList;
        }

        /// <summary>
        /// Seits Controls Setzen abhängig vom ausgewählten Drittanbietern
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            EmbeddedProvider();


            // The result is true only when ProviderName equals "MonKey" exactly; the string
            // comparison is ordinal and case-sensitive.
            foreach (string provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }


        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Liste_MandantenAlle = new List<Mandantenstamm>();
            FileInfo fi_MandantWj;
            List<string> File_Mandantenstamm = new List<string>();
            List<string> Datei_Mandant = new List<string>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // The manual check receives this same mandantenstamm, and its Result is tested right
            // after. Any other ErkennungArt accepts the folder without a check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // On a failed check the entry is returned with an empty Mandantennummer. If
                // ErrorResult does not answer "OK", control skips the else branch and reaches the
                // final add, so the caller gets the entry either way.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Liste_MandantenAlle.Add(mandantenstamm);
                    return Liste_MandantenAlle;
                }
            }
            else
            {
                List<string> jahre = new List<string>();
                // Searches every subfolder of PathZeitraum; each matching booking file counts as
                // one fiscal year.
                jahre = Directory.EnumerateFiles(PathZeitraum, ("buchungen*.txt").ToLower(), SearchOption.AllDirectories).ToList();

                // Only a folder with a single fiscal year goes on. With two or more booking files,
                // Error_AnzahlJahre_Result is told the count and the short class name, and the
                // entry returns with Result false.
                if (jahre.Count > 1)
                {
                    string wechsel = mandantenstamm.Error_AnzahlJahre_Result(jahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    jahre.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Liste_MandantenAlle.Add(mandantenstamm);
                    return Liste_MandantenAlle;
                }

                try
                {
                    List<string> Liste_Personenkonten = new List<string>();
                    // The year comes from the booking file's name, for example "Buchungen2023.txt"
                    // becomes "buchungen2023.txt" and then "2023". Any exception here, such as no
                    // file at index 0, is swallowed and leaves Jahr as it was.
                    fi_MandantWj = new FileInfo(Directory.EnumerateFiles(PathZeitraum, ("buchungen*.txt").ToLower(), SearchOption.AllDirectories).ToList()[0]);
                    mandantenstamm.Jahr = fi_MandantWj.Name.ToLower().Replace("buchungen", string.Empty).Replace(".txt", string.Empty);

                    long value;
                    // A remainder that is not a whole number, e.g. "2023_1", empties Jahr, which
                    // later stops the fiscal-year dates from being derived.
                    if (!long.TryParse(mandantenstamm.Jahr, out value))
                    {
                        mandantenstamm.Jahr = string.Empty;
                    }
                }
                catch (Exception)
                {
                }

                try
                {
                    // Every mandant.txt under the path is read into the same object, so with
                    // several files the last one enumerated decides the values.
                    File_Mandantenstamm = Directory.EnumerateFiles(PathZeitraum, ("mandant.txt").ToLower(), SearchOption.AllDirectories).ToList();
                    for (int i = 0; i < File_Mandantenstamm.Count; i++)
                    {
                        fi_MandantWj = new FileInfo(File_Mandantenstamm[i]);

                        // Read with the shared encoding property, code page 1252 unless the caller
                        // set another.
                        Datei_Mandant = File.ReadAllLines(fi_MandantWj.FullName, encoding).ToList();
                        for (int y = 0; y < Datei_Mandant.Count; y++)
                        {
                            // Only the second line is used: the first is treated as the header and
                            // any later lines are ignored.
                            if (y == 1)
                            {
                                // Fields are split on tabs and each has its double quotes removed
                                // before use.
                                string[] spalten_String = Datei_Mandant[y].Split('\t');

                                try
                                {
                                    // Column 0 fills both Kurzbezeichnung and Name1.
                                    mandantenstamm.Kurzbezeichnung = spalten_String[0].Replace("\"", "");
                                    mandantenstamm.Name1 = spalten_String[0].Replace("\"", "");
                                    mandantenstamm.Strasse = spalten_String[2].Replace("\"", "");
                                    mandantenstamm.Plz = spalten_String[3].Replace("\"", "");
                                    mandantenstamm.Ort = spalten_String[4].Replace("\"", "");
                                    mandantenstamm.Telefon1 = spalten_String[5].Replace("\"", "");
                                    mandantenstamm.Fax = spalten_String[6].Replace("\"", "");
                                    mandantenstamm.Email = spalten_String[7].Replace("\"", "");
                                    // Columns 1 and 8 are not read; the VAT id comes from column
                                    // 9.
                                    mandantenstamm.UstID = spalten_String[9].Replace("\"", "");
                                    // Quotes, the leading product text and "(BV)" are stripped,
                                    // leaving only the chart number, e.g. "TORDEREL SKR 04" gives
                                    // "4".
                                    mandantenstamm.SKR = spalten_String[10].Replace("\"", "").Replace("TORDEREL SKR 0", string.Empty).Replace("(BV)", string.Empty).TrimStart();
                                    mandantenstamm.SkrArt = "angeliefert";
                                    mandantenstamm.VersteuerungsArt = spalten_String[11].Replace("\"", "");
                                    // Exact, case-sensitive mapping of the column 11 text:
                                    // "Einnahmen-Überschussrechnung" gives "ist",
                                    // "Betriebsvermögensvergleich" gives "soll", and anything
                                    // else, including empty, gives "unbekannt".
                                    if (mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                    {
                                        mandantenstamm.VersteuerungsArt = "ist";
                                    }
                                    else if (mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich")
                                    {
                                        mandantenstamm.VersteuerungsArt = "soll";
                                    }
                                    else
                                    {
                                        mandantenstamm.VersteuerungsArt = "unbekannt";
                                    }

                                    // Only the euro sign is rewritten, so "€" becomes "EUR" and
                                    // other currency text passes through.
                                    mandantenstamm.Hauswaehrung = spalten_String[12].Replace("\"", "").Replace("€","EUR");
                                    mandantenstamm.SteuerNummer = spalten_String[13].Replace("\"", "");


                                    //Wirtschaftsjahr richtig Erkennen
                                    if (!string.IsNullOrEmpty(spalten_String[14].Replace("\"", "")) & !string.IsNullOrEmpty(mandantenstamm.Jahr))
                                    {
                                        // Runs only if column 14 is non-empty and Jahr is known.
                                        // The value "false" (any case) makes the fiscal year the
                                        // calendar year, e.g. Jahr "2023" gives WjBeginn
                                        // "01.01.2023" and WjEnde "31.12.2023". Other values leave
                                        // the Wj fields unset.
                                        if (spalten_String[14].Replace("\"", "").ToLower() == "false")
                                        {
                                            mandantenstamm.WjBeginnTag = "01";
                                            mandantenstamm.WjBeginnMonat = "01";
                                            mandantenstamm.WjBeginnJahr = mandantenstamm.Jahr;
                                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                            mandantenstamm.WjEndeTag = "31";
                                            mandantenstamm.WjEndeMonat = "12";
                                            mandantenstamm.WjEndeJahr = mandantenstamm.Jahr;
                                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    // A row with too few columns throws out of the field block.
                                    // Fields set before the failing index stay filled, the message
                                    // is shown, and the lines after this catch still mark the
                                    // entry valid.
                                    System.Windows.Forms.MessageBox.Show(e.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                }

                                // The source folder is the folder of the mandant.txt just read,
                                // and Provider is the short class name.
                                mandantenstamm.PathOriginalFibu = fi_MandantWj.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                mandantenstamm.Result = true;
                            }
                        }

                        // If a saved "dtb_mandant2.csv" exists anywhere under the path, it is
                        // passed with the current entry to MandantenstammGespeichert; this runs
                        // once per mandant.txt read.
                        List<string> MandantenstammFertig = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        if (MandantenstammFertig.Count > 0)
                        {
                            mandantenstamm.MandantenstammGespeichert(mandantenstamm, MandantenstammFertig);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Covers failed searches and failed reads: the message is shown and the entry
                    // is returned as far as it was filled.
                    System.Windows.Forms.MessageBox.Show(e.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                }
            }
            // The accepted path and the refused path whose ErrorResult was not "OK" both end here
            // with the single entry.
            Liste_MandantenAlle.Add(mandantenstamm);
            return Liste_MandantenAlle;
        }


        /// <summary>
        /// Chooses at most one file per category. A file qualifies when its lowercased name
        /// contains the category word joined to the year of Wj_Beginn, e.g. Wj_Beginn "01.01.2023"
        /// looks for "kontenrahmen2023", "debitoren2023", "kreditoren2023" and "sachkonten2023".
        /// Through the else-if chain a name is claimed by the first category it matches, and with
        /// several files of one category the last one enumerated wins.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo fi;
            string karteifile_Konten = string.Empty;
            string karteifile_Debitoren = string.Empty;
            string karteifile_Kreditoren = string.Empty;
            string karteifile_Sachkonten = string.Empty;

            // Only .txt files are considered, searched in all subfolders of Path_Import.
            List<string> xmlKartei = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories).ToList();
            foreach (string file in xmlKartei)
            {
                fi = new FileInfo(file);
                string kartei = fi.Name.ToLower();

                // DateTime.Parse reads Wj_Beginn with the current culture; a date it cannot parse
                // throws out of DatenEinlesen, since nothing here catches it.
                if (kartei.Contains(("kontenrahmen" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    // The chart of accounts is taken if any of the debitor, creditor or ledger
                    // master flags is set.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        karteifile_Konten = fi.FullName;
                    }
                }
                else if (kartei.Contains(("debitoren" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    // Each booking file is taken only when bookings are checked, whatever the
                    // master flags say.
                    if (faktoren.Chk_Buchungen)
                    {
                        karteifile_Debitoren = fi.FullName;
                    }
                }
                else if (kartei.Contains(("kreditoren" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        karteifile_Kreditoren = fi.FullName;
                    }
                }
                else if (kartei.Contains(("sachkonten" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        karteifile_Sachkonten = fi.FullName;
                    }
                }
            }


            //Datenimport
            if (!string.IsNullOrEmpty(karteifile_Konten)) { Konten(karteifile_Konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            // The account master call just above runs first. The booking readers then follow in
            // the fixed order debitors, creditors, ledger accounts, each appending to the shared
            // ListeBuchung, and a category without a file is skipped.
            if (!string.IsNullOrEmpty(karteifile_Debitoren)) { BuchungenDebitoren(karteifile_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            if (!string.IsNullOrEmpty(karteifile_Kreditoren)) { BuchungenKreditoren(karteifile_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            if (!string.IsNullOrEmpty(karteifile_Sachkonten)) { BuchungenSachkonten(karteifile_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
        }


        /// <summary>
        /// Reads the chart of accounts. Column 2 decides the kind: exactly "Debitoren/" makes a
        /// debitor, exactly "Kreditoren/" a creditor, and any other value a ledger account. Columns
        /// 0 and 1 give the number and the name.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each line of the file on tabs; the first row is the header and is
            // skipped below.
            List<string[]> spalten_String = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int zeilenNr = 0;
            foreach (string[] spalten in spalten_String.Skip(1))
            {
                zeilenNr++;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // TypKonto is stored on the Sachkonto object even for personal accounts, where
                    // it only selects the branch.
                    sachkonto.TypKonto = spalten[2].Replace("\"", "");

                    if (sachkonto.TypKonto.Equals("Debitoren/"))
                    {
                        // A numeric account number is normalised through double, e.g. "010000"
                        // gives 10000 and then "10000"; text that does not parse stays as read.
                        personenkonto.AltKonto = spalten[0].Replace("\"", "");
                        if (double.TryParse(personenkonto.AltKonto, out double altKonto))
                        {
                            personenkonto.AltKonto = altKonto.ToString();
                        }

                        //Ermitteln des neuen KontoWertes
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A converted number that is not numeric is never imported. Without a
                        // chart change it is marked Abgelehnt and listed in the static notice
                        // list; with a chart change active the row is dropped without a notice.
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else { continue; }
                        }

                        // The multiplier applies only when above 1, e.g. 10000 × 10 = 100000. A
                        // number with a fractional part makes Convert.ToInt64 throw, and the row
                        // goes to ErrorResult.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                        }

                        // Out-of-range numbers, e.g. 100000 against a debitor range of 10000 to
                        // 69999, raise the Error_Multiplizieren dialog. OK lists the account as a
                        // notice and moves on; any other answer ends Konten at once, skipping the
                        // remaining rows and the sorting below.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else { return; }
                        }

                        // Column 1 serves as both short and long name and column 11 as the VAT id;
                        // a row shorter than 12 columns throws here and goes to ErrorResult.
                        personenkonto.KURZBEZ = spalten[1].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = spalten[1].Replace("\"", "");
                        personenkonto.USTID = spalten[11].Replace("\"", "");

                        //Übergabe der Kontoinformation
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else if (sachkonto.TypKonto.Equals("Kreditoren/"))
                    {
                        // Same steps as the debitor branch, checked against the creditor range and
                        // added to ListeStammKreditoren.
                        personenkonto.AltKonto = spalten[0].Replace("\"", "");
                        if (double.TryParse(personenkonto.AltKonto, out double altKonto))
                        {
                            personenkonto.AltKonto = altKonto.ToString();
                        }

                        //Ermitteln des neuen KontoWertes
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else { continue; }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                        }

                        // Same dialog rule as for debitors: OK records a notice, any other answer
                        // leaves Konten.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else { return; }

                        }


                        personenkonto.KURZBEZ = spalten[1].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = spalten[1].Replace("\"", "");
                        personenkonto.USTID = spalten[11].Replace("\"", "");



                        //Übergabe der Kontoinformation
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                    }
                    else
                    {

                        // Ledger accounts use Konverter_Konto_Sachkonten and get neither the
                        // multiplier nor a range check.
                        sachkonto.AltKonto = spalten[0].Replace("\"", "");
                        if (double.TryParse(sachkonto.AltKonto, out double altKonto))
                        {
                            sachkonto.AltKonto = altKonto.ToString();
                        }

                        //Ermitteln des neuen KontoWertes
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        // Same reject rule as for personal accounts: a notice without a chart
                        // change, a silent skip with one.
                        if (!double.TryParse(sachkonto.KONTO, out _))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv) { continue; }
                        }


                        // The names are set before the sub-account split, because the split passes
                        // the description on and then blanks it.
                        sachkonto.KURZBEZ = spalten[1].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = spalten[1].Replace("\"", "");

                        //Sachkontennummer Sachkontonummer SA und Unterkonto UK trennen
                        string[] KontoIn = sachkonto.KONTO.Split('.');
                        // A converted number with a dot carries a sub-account, e.g. "1200.01"
                        // gives account "1200" and sub-account "01". These go to
                        // UnterkontoSachkontoErmitteln with the new client number and the
                        // fiscal-year start, after which the ledger entry's names are cleared.
                        if (KontoIn.Length > 1)
                        {
                            sachkonto.KONTO = KontoIn[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoIn[1], sachkonto.BEZEICHNUNG, KontoIn[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        // Only a numeric account number is handed to Sachkonto_Nummern_Erweitern.
                        if (double.TryParse(sachkonto.KONTO, out _))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }

                        //Übergabe der Kontoinformation
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        // The row's Unterkonto is listed only if its SATZARTUKTO reads "UK" at
                        // this point.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                }
                catch (Exception fehler)
                {
                    // zeilenNr counts data rows from 1, without the header. ErrorResult "OK" goes
                    // on with the next row; any other answer ends Konten before the sorting.
                    if (sachkonto.ErrorResult(fehler, zeilenNr).ToString() == "OK") { continue; }
                    else { return; }
                }

            }

            // The parsed rows are not needed after the loop.
            spalten_String.Clear();

            // Every KONTO in the whole list must be an integer string here. This sort sits outside
            // any try, so a non-integer value throws out of Konten.
            var sortList = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = sortList.ToList();
            // Distinct keeps the sorted order and removes duplicates by whatever equality
            // Sachkonto defines.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            try
            {
                // Sub-accounts are sorted the same way, but a failure only shows a message: ToList
                // throws before the assignment, so the list keeps its previous order.
                var unterKontoStamm = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = unterKontoStamm.ToList();
            }
            catch (Exception e)
            {
                System.Windows.Forms.MessageBox.Show(e.Message, "Hinweis Sortieren Sachkonten");
            }
        }



        /// <summary>
        /// Reads debitor bookings. Columns: 0 account, 1 date as year-month-day, 2 document number,
        /// 3 text, 4 contra account, 5 debit, 6 credit, 9 an extra field. A row becomes a booking
        /// against the clearing account with key "4", or an opening balance against Neu_Skr_Sv_Deb
        /// with key "7".
        /// </summary>
        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> spalten_String = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int zeilenNr = 0;
            foreach (string[] spalten in spalten_String.Skip(1))
            {
                zeilenNr++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Normalised through double, as in Konten, e.g. "010000" gives "10000".
                    buchung.AltKonto = spalten[0].Replace("\"", "");
                    if (double.TryParse(buchung.AltKonto, out double altKonto))
                    {
                        buchung.AltKonto = altKonto.ToString();
                    }

                    bool SkipdebitorIn = false;

                    // Numeric accounts are checked for skipping in integer form, other text as it
                    // stands; a fractional number makes Convert.ToInt64 throw into ErrorResult.
                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        SkipdebitorIn = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipdebitorIn = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    // An account on the skip list drops the row without any notice.
                    if (SkipdebitorIn){ continue; }

                    //Ermitteln des neuen KontoWertes
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    // The conversion runs on this booking and may set Abgelehnt. A rejected
                    // booking is listed in the static notice list and nothing more is read from
                    // its row.
                    if (buchung.Abgelehnt) 
                    { 
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); 
                        continue; 
                    }

                    // Column 4 is kept both as the old contra account and as free field 1.
                    buchung.AltGegenkonto = spalten[4].Replace("\"", "");

                    buchung.BU_FREIESFELD1 = spalten[4].Replace("\"", "");
                    // Semicolons are removed from the text, e.g. "Miete; Mai" becomes "Miete Mai".
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");

                    //Ermitteln des Gegenkontos
                    //prüfen ob Eröffnungsbuchung
                    if (buchung.AltGegenkonto == string.Empty && buchung.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        // An opening balance needs an empty contra account and the text exactly
                        // "EB-Wert:". It is booked against Neu_Skr_Sv_Deb with key "7"; every
                        // other row goes against the clearing account with key "4". Key "7" later
                        // turns the amount into a carried-forward balance.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchung.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    // An empty date takes the fiscal-year start. Otherwise "2023-05-17" is
                    // rearranged to "17.05.2023", and a date without two dashes throws into
                    // ErrorResult.
                    if (string.IsNullOrEmpty(spalten[1].Replace("\"", "")))
                    {
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        string[] Belegdatum = spalten[1].Replace("\"", "").Split('-');
                        string belegtag = Belegdatum[2];
                        string beleg_Monat = Belegdatum[1];
                        string beleg_Jahr = Belegdatum[0];
                        buchung.BELEGDATUM = belegtag + "." + beleg_Monat + "." + beleg_Jahr;
                    }

                    // The rearranged date is parsed with the current culture and checked against
                    // Faktoren before the booking date is set equal to it.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                    // The fiscal-year month comes from Faktoren. Calendar month and year are taken
                    // as plain numbers, so "17.05.2023" gives "5" and "2023".
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR = spalten[2].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");

                    // Amounts are parsed with the current culture; an empty amount column throws
                    // into ErrorResult.
                    buchung.BetragSoll = Convert.ToDouble(spalten[5].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(spalten[6].Replace("\"", ""));

                    // Debit minus credit, rounded to cents, e.g. 100.00 − 0 = 100 and 0 − 45.50 =
                    // −45.5.
                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben),2);
                    
                    // Rows that net to zero are not imported.
                    if(buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    // For key "7" the net amount moves to BetragSaldovortrag, debit and credit are
                    // cleared, and the document number from column 2 is replaced by
                    // "Saldovortrag".
                    if (buchung.BUCHUNGSSL == "7")
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                        buchung.BELEGNR = "Saldovortrag";
                    }

                    // Column 9 loses its quotes and every dash, e.g. "A-12-3" gives "A123".
                    buchung.BU_FREIESFELD2 = spalten[9].Replace("\"", string.Empty).Replace("-", string.Empty);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                }
                catch (Exception fehler)
                {
                    // Same row error rule as in Konten: "OK" continues, any other answer stops
                    // this file.
                    if (buchung.ErrorResult(fehler, zeilenNr).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            // The parsed rows are not needed once the loop ends.
            spalten_String.Clear();
        }

        /// <summary>
        /// Reads creditor bookings with the same columns and steps as the debitor reader; only the
        /// opening-balance contra account, Neu_Skr_Sv_Kred, differs.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> spalten_String = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int zeilenNr = 0;
            foreach (string[] spalten in spalten_String.Skip(1))
            {
                zeilenNr++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = spalten[0].Replace("\"", "");
                    if (double.TryParse(buchung.AltKonto, out double altKonto))
                    {
                        buchung.AltKonto = altKonto.ToString();
                    }

                    bool SkipUebst = false;

                    // Skip check as for debitors: the integer form for numbers, raw text
                    // otherwise.
                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        SkipUebst = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipUebst = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipUebst) { continue; }

                    //Ermitteln des neuen KontoWertes
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    // A booking marked Abgelehnt by the conversion is listed as a notice and the
                    // rest of its row is not read.
                    if (buchung.Abgelehnt) 
                    { 
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); 
                        continue; 
                    }


                    // Column 4 again fills both the old contra account and free field 1.
                    buchung.AltGegenkonto = spalten[4].Replace("\"", "");
                    
                    buchung.BU_FREIESFELD1 = spalten[4].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");

                    //Ermitteln des Gegenkontos
                    //prüfen ob Eröffnungsbuchung
                    if (buchung.AltGegenkonto == string.Empty && buchung.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        // Opening balances of creditors go against Neu_Skr_Sv_Kred with key "7".
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchung.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    // An empty date takes the fiscal-year start; "2023-05-17" becomes
                    // "17.05.2023".
                    if (string.IsNullOrEmpty(spalten[1].Replace("\"", "")))
                    {
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        string[] Belegdatum = spalten[1].Replace("\"", "").Split('-');
                        string belegtag = Belegdatum[2];
                        string beleg_Monat = Belegdatum[1];
                        string beleg_Jahr = Belegdatum[0];
                        buchung.BELEGDATUM = belegtag + "." + beleg_Monat + "." + beleg_Jahr;
                    }

                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR = spalten[2].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");

                    buchung.BetragSoll = Convert.ToDouble(spalten[5].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(spalten[6].Replace("\"", ""));

                    // Same net amount rule: debit minus credit, rounded to two places, with zero
                    // results dropped.
                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    // Key "7" turns the amount into a carried-forward balance and sets the
                    // document number to "Saldovortrag".
                    if (buchung.BUCHUNGSSL == "7")
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                        buchung.BELEGNR = "Saldovortrag";
                    }

                    buchung.BU_FREIESFELD2 = spalten[9].Replace("\"", string.Empty).Replace("-", string.Empty);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                }
                catch (Exception fehler)
                {
                    // Same row error rule as the other readers.
                    if (buchung.ErrorResult(fehler, zeilenNr).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            spalten_String.Clear();
        }

        /// <summary>
        /// Reads ledger account bookings like the two personal readers, but converts the account
        /// with Ermitteln_Konto_Eindeutig_Sachkonten and books opening balances against
        /// Neu_Skr_Sv_Sach.
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> spalten_String = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int zeilenNr = 0;


            foreach (string[] spalten in spalten_String.Skip(1))
            {
                zeilenNr++;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = spalten[0].Replace("\"", "");
                    if (double.TryParse(buchung.AltKonto, out double altKonto))
                    {
                        buchung.AltKonto = altKonto.ToString();
                    }

                    bool SkipsachkontoIn = false;

                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        // Accounts on the skip list are dropped here as well, checked in integer
                        // form when numeric.
                        SkipsachkontoIn = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipsachkontoIn = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipsachkontoIn) { continue; }

                    //Ermitteln des neuen KontoWertes
                    buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    // Rejected ledger bookings join the same static notice list as rejected
                    // personal bookings.
                    if (buchung.Abgelehnt) 
                    { 
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }


                    // Column 4 becomes both the old contra account and free field 1.
                    buchung.AltGegenkonto = spalten[4].Replace("\"", "");

                    buchung.BU_FREIESFELD1 = spalten[4].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");


                    //prüfen ob Eröffnungsbuchung
                    if (buchung.AltGegenkonto == string.Empty && buchung.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        // Opening balances of ledger accounts go against Neu_Skr_Sv_Sach with key
                        // "7"; all others go against the clearing account with key "4".
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        buchung.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    // Same date handling: an empty value gives the fiscal-year start, and
                    // year-month-day is rearranged to day.month.year.
                    if (string.IsNullOrEmpty(spalten[1].Replace("\"", "")))
                    {
                        buchung.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        string[] Belegdatum = spalten[1].Replace("\"", "").Split('-');
                        string belegtag = Belegdatum[2];
                        string beleg_Monat = Belegdatum[1];
                        string beleg_Jahr = Belegdatum[0];
                        buchung.BELEGDATUM = belegtag + "." + beleg_Monat + "." + beleg_Jahr;
                    }

                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR = spalten[2].Replace("\"", "");
                    buchung.BUCHUNGSTEXT = spalten[3].Replace("\"", "").Replace(";", "");
                    // Amounts are parsed with the current culture, as in the other readers.
                    buchung.BetragSoll = Convert.ToDouble(spalten[5].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(spalten[6].Replace("\"", ""));

                    // Net amount rounded to cents; a zero result skips the row.
                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (buchung.BUCHUNGSSL == "7")
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                        buchung.BELEGNR = "Saldovortrag";
                    }

                    buchung.BU_FREIESFELD2 = spalten[9].Replace("\"", string.Empty).Replace("-", string.Empty);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                }
                catch (Exception fehler)
                {
                    // ErrorResult "OK" continues with the next row; any other answer ends this
                    // reader.
                    if (buchung.ErrorResult(fehler, zeilenNr).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The parsed rows are not needed after the last row.
            spalten_String.Clear();
        }

        /// <summary>
        /// Shared by the mandant.txt read and all four readers; it defaults to code page 1252 and
        /// can be set before the methods are called.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    }
}
