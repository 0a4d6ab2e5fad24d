/*
 * Detects and reads the tab-separated exports of a bookkeeping service. CanConvert and SetControls
 * decide whether the class applies, and the fixed boolean properties set which import options the
 * form offers. MandantenstammAusWirtschaftsjahr takes the fiscal year from the booking export's
 * file name and the chart-of-accounts parameters from the account export. DatenEinlesen then
 * imports ledger accounts, person accounts and bookings, in that order, into one shared
 * ThirdPartyProvidersImport. Rows that cannot be mapped go to its static hint lists, and a row
 * that throws is passed to the record's ErrorResult, whose answer decides between skipping the row
 * and stopping that import step.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Holds no data between calls apart from its settable properties, so every import result
    /// depends only on the arguments, the files found and the encoding property.
    /// </summary>
    internal class LexOffice : IThirdPartyProvider
    {
        public string Aufbereitungsart
        {
            // Fixed processing mode that this provider reports to the converter; it does not
            // depend on the files read.
            get { return "BSL 4"; }
        }
        public bool Automatically
        {
            get; set;
        }
        public bool cbx_Aufbereitung_Enabled
        {
            get; set;
        }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Code page 1252 is the Windows Western European encoding; the parameter scan and all
        /// three imports read their files with this property, so changing it affects every step at
        /// once.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        // Mandantenstamm
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        /// <summary>
        /// Fixed option pairs: Enabled decides whether the user may toggle an option and Checked is
        /// its preset. Fixed assets, open-item lists and balance lists are neither offered nor
        /// preset, while the client master is preset but locked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Bookings, customers, ledger data, suppliers and ledger accounts are all preset and can
        /// be switched off by the user; DatenEinlesen reads the matching Chk flags from Faktoren.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }


        /// <summary>
        /// Prefix handling for person account numbers is off entirely, and both prefix values are
        /// 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        public string NameDerKlasse
        {
            // object.ToString is not overridden in this class, so this returns the full type name;
            // the methods below keep only the text after the last dot as the bare class name.
            get { return this.ToString(); }
        }
               
        /// <summary>
        /// Returns true only when the given paths include both a booking export and an account
        /// export. File names are lowered before the test, so case does not matter, and an empty
        /// sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string DateiFilterKonten = "export_buchungen_von";
            string DateiFilterPersonenkonten = "export_konten_von";
            bool Result_1 = false;
            bool Result_2 = false;

            foreach (string files in FremdanbieterInfos)
            {
                var fi = new FileInfo(files);
                if (fi.Name.ToLower().Contains(DateiFilterKonten)) { Result_1 = true; }
                if (fi.Name.ToLower().Contains(DateiFilterPersonenkonten)) { Result_2 = true; }
            }
            return Result_1 && Result_2;                     
        }
        /// <summary>
        /// The names this provider answers to; SetControls compares against exactly these strings.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list = new List<string>
            {
                "LexOffice",
                "Lexware Office"
            };
            return list;
        }
        /// <summary>
        /// Returns whether ProviderName equals one of the embedded names exactly, case included;
        /// the loop stops at the first match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {            
            bool Gefunden = false;

            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Gefunden = true;
                    break;
                }
            }
            return Gefunden;
        }
        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. The steps are: an optional manual
        /// check; rejection when more than one booking export exists; fiscal-year dates taken from
        /// the booking export's name; account parameters taken from the account export; and finally
        /// any saved client file.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListJahre = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();           

            // Only the manual mode runs the provider check. Any other value treats the record as
            // accepted and goes straight on to automatic detection.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else { mandantenstamm.Result = true; }

            // A failed manual check whose error answer is OK ends here and returns the unaccepted
            // record. Any other answer falls through, skips the detection block below and still
            // reaches the saved-file step.
            if (!mandantenstamm.Result && analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                ListJahre.Add(mandantenstamm);
                return ListJahre;
            }
            
            if (mandantenstamm.Result == true)
            {
                List<string> Files = new List<string>();
                // The search covers all subfolders, so two exports in different folders also count
                // as several fiscal years.
                Files = Directory.EnumerateFiles(PathZeitraum, "Export_Buchungen_von*.txt".ToLower(), SearchOption.AllDirectories).ToList();
                                
                // Only one fiscal year per import is allowed. With two or more booking exports,
                // the record loses its client number, is marked as failed and is returned at once.
                if (Files.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(Files.Count, NameDerKlasse.Split('.').Last().ToString());
                    Files.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    ListJahre.Add(mandantenstamm);
                    return ListJahre;
                }

                try
                {                    
                    // FirstOrDefault yields null when no booking export exists; the FileInfo
                    // constructor then throws, and the catch below reports the message.
                    FileInfo fileInfo = new FileInfo
                    (
                        Directory.EnumerateFiles(PathZeitraum, "Export_Buchungen_von*.txt".ToLower(),
                        SearchOption.AllDirectories).ToList().FirstOrDefault()
                    );
                    // The name is read as underscore-separated parts, with the start date in part
                    // 3 and the end date in part 5. For
                    // Export_Buchungen_von_2023-01-01_bis_2023-12-31.txt, Wj1 is 2023, 01, 01 and
                    // Wj2 is 2023, 12, 31.txt.
                    string[] Files1 = fileInfo.Name.Split('_');
                    string[] Wj1 = Files1[3].Split('-');
                    string[] Wj2 = Files1[5].Split('-');                    

                    mandantenstamm.WjBeginnJahr = Wj1[0];
                    mandantenstamm.WjBeginnMonat = Wj1[1];
                    mandantenstamm.WjBeginnTag = Wj1[2];
                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                    mandantenstamm.WjEndeJahr = Wj2[0];
                    mandantenstamm.WjEndeMonat = Wj2[1];
                    // The end day still carries the extension, so 31.txt becomes 31 and WjEnde
                    // becomes 31.12.2023; both dates are stored as day.month.year.
                    mandantenstamm.WjEndeTag = Wj2[2].Replace(".txt", string.Empty);
                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                    // The short name, first name line and provider all receive the bare class
                    // name, the text after the last dot of the full type name.
                    mandantenstamm.Kurzbezeichnung = NameDerKlasse.Split('.').Last().ToString();
                    mandantenstamm.Name1 = mandantenstamm.Kurzbezeichnung;
                    // The folder holding the booking export is stored as the source path of the
                    // ledger data.
                    mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                    mandantenstamm.Provider = NameDerKlasse.Split('.').Last().ToString();

                    mandantenstamm.Result = true;

                }
                catch (Exception ex)
                {
                    // Any failure while reading the name, for example a name with fewer than six
                    // parts, is shown to the user and leaves a fresh, empty record. The parameter
                    // step below then writes into that new record.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    mandantenstamm = new Mandantenstamm();
                }

                try
                {
                    List<string> liste = new List<string>();
                    List<string> zeilenListe = new List<string>();
                    // Parameters come from the first account export found; column 0 holds the
                    // account number and column 1 its name.
                    liste = Directory.EnumerateFiles(PathZeitraum, "Export_Konten_von_*.txt".ToLower(), SearchOption.AllDirectories).ToList();

                    if (liste.Count > 0)
                    {
                        int Spalte = 1;
                        int StartSpalte = 0;
                        string AktivKonto = string.Empty;
                        string DebiKonto = string.Empty;
                        string TransitKonto = string.Empty;
                        string KassenKonto = string.Empty;
                        string EdvKonto = string.Empty;
                        string SVortragKonto = string.Empty;
                        string KredKonto = string.Empty;
                        zeilenListe = File.ReadAllLines(liste[0], encoding).ToList();

                        // Each scan keeps the number from the first row whose lowered name starts
                        // with the given text. If no row matches, the variable stays empty.
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("bank"))
                            {
                                AktivKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                // Passing through Int64 drops leading zeros, so 01200 is stored as
                                // 1200. A non-numeric number, or a row without a tab, throws, and
                                // the empty catch below ends the whole parameter step with the
                                // remaining values unset.
                                AktivKonto = Convert.ToString(Convert.ToInt64(AktivKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("forderungen aus"))
                            {
                                DebiKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                DebiKonto = Convert.ToString(Convert.ToInt64(DebiKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("transit"))
                            {
                                TransitKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                TransitKonto = Convert.ToString(Convert.ToInt64(TransitKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("kasse"))
                            {
                                KassenKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                KassenKonto = Convert.ToString(Convert.ToInt64(KassenKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("edv"))
                            {
                                EdvKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                EdvKonto = Convert.ToString(Convert.ToInt64(EdvKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            // Matching is by prefix, so both words must match here; a name that
                            // only begins with Saldenvortrag is not enough.
                            if (test.ToLower().StartsWith("saldenvortrag sachkonten"))
                            {
                                SVortragKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                SVortragKonto = Convert.ToString(Convert.ToInt64(SVortragKonto));
                                break;
                            }
                        }
                        for (int i = 0; i < zeilenListe.Count; i++)
                        {
                            string test = zeilenListe[i].Split('\t').ElementAt(Spalte).Replace("\"", string.Empty);
                            if (test.ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                KredKonto = zeilenListe[i].Split('\t').ElementAt(StartSpalte).Replace("\"", string.Empty);
                                KredKonto = Convert.ToString(Convert.ToInt64(KredKonto));
                                break;
                            }
                        }

                        // The seven numbers, each empty where nothing matched, go to SkrParameter.
                        // The same record is passed both as the target and as the first argument.
                        mandantenstamm.SkrParameter(mandantenstamm,
                                                    AktivKonto,
                                                    DebiKonto,
                                                    TransitKonto,
                                                    KassenKonto,
                                                    EdvKonto,
                                                    SVortragKonto,
                                                    KredKonto);

                        // Person account numbers are one digit longer than ledger account numbers,
                        // so a ledger length of 4 gives 5. This reads LaengeSachkonten as it
                        // stands after SkrParameter; an empty or non-numeric value throws into the
                        // silent catch.
                        mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                        // The two Art fields record how each length was obtained.
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                    }
                    liste.Clear();
                    zeilenListe.Clear();
                }
                catch (Exception)
                {

                }
            }            

            // A saved client file anywhere below the path is applied last, after all derived
            // values. This happens even when the detection block above did not run.
            var aList2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (aList2.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, aList2);
            }

            // Whether accepted or not, the single record is returned; callers can tell success
            // from its Result flag.
            ListJahre.Add(mandantenstamm);
            return ListJahre;
        }      
        /// <summary>
        /// Finds the three export files under Path_Import and imports them into the same
        /// ThirdPartyProvidersImport in a fixed order: ledger accounts, then person accounts, then
        /// bookings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)

        {
            string Konten = string.Empty;
            string Personenkonten = string.Empty;
            string Buchungen = string.Empty;

            // Only .txt files are considered, in all subfolders; if several names match the same
            // kind, the last one enumerated is used.
            var Files = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories);
            foreach (string files in Files)
            {
                FileInfo fileInfo = new FileInfo(files);
                string filter = fileInfo.Name.ToLower();

                // The account export is tested first. A file is kept only when its import option
                // is on; person accounts are read when either customers or suppliers are selected.
                if (filter.Contains("export_konten_von"))
                {
                    if (faktoren.Chk_Sachkonten) { Konten = fileInfo.FullName; }
                }
                else if (filter.Contains("export_personenkonten_von"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren) { Personenkonten = fileInfo.FullName; }
                }
                else if (filter.Contains("export_buchungen_von"))
                {
                    if (faktoren.Chk_Buchungen) { Buchungen = fileInfo.FullName; }
                }
            }
            // An empty path means the file was not found or its option was off, and that import
            // step is skipped.
            if (!string.IsNullOrEmpty(Konten))
            {
                SachKonten(Konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Personenkonten))
            {
                PersonenKonten(Personenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Buchungen))
            {
                Buchungen_lesen(Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Imports ledger accounts from the account export, skipping the header row. Results go to
        /// ListeStammSachkonten and, for split numbers, to ListeStammUnterkonten; both lists are
        /// sorted by number at the end.
        /// </summary>
        void SachKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Records old numbers already seen, so only the first row of a repeated number is
            // imported and later duplicates are ignored silently.
            Dictionary<string, string> keyValuePairs = new Dictionary<string, string>();
            List<string[]> list = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            long Index = 1;
            var List = list.Skip(1);
            foreach (string[] item in List)
            {
                Sachkonto sachkonto = new Sachkonto();
                Index++;
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Quotes are removed and a numeric value is normalised through double, so 0480
                    // and 480 count as the same account.
                    sachkonto.AltKonto = item[0].Replace("\"", "");

                    if (double.TryParse(sachkonto.AltKonto, out double S))
                    { sachkonto.AltKonto = S.ToString(); }

                    if (!keyValuePairs.ContainsKey(sachkonto.AltKonto))
                    {
                        keyValuePairs.Add(sachkonto.AltKonto, "alt");

                        // Kontenrahmenprüfung
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        sachkonto.KURZBEZ = item[1].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = item[1].Replace("\"", "");

                        string[] Konto = sachkonto.KONTO.Split('.');
                        if (Konto.Length > 1)
                        {
                            sachkonto.KONTO = Konto[0];
                            unterkonto.UnterkontoSachkontoErmitteln(
                                Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                faktoren.Wj_Beginn,
                                Konto[1],
                                sachkonto.BEZEICHNUNG,
                                Konto[0]
                            );

                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        // A non-numeric result means the account has no place in the new chart.
                        // Without a chart change the row is marked rejected and added to the hint
                        // list; with an active chart change it is dropped without a hint.
                        bool Result = double.TryParse(sachkonto.KONTO, out double S2);

                        if (Result)
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        // Only accounts below the debtor range are stored. The test uses the old
                        // number times the ledger multiplier, so with multiplier 10 the old 1200
                        // is compared as 12000 against Neu_Skr_Von_Debitoren; higher numbers are
                        // left out without a hint.
                        if
                        (
                            Convert.ToInt64(sachkonto.AltKonto) *
                            faktoren.Multiplikator_Sachkonten <
                            faktoren.Neu_Skr_Von_Debitoren
                        )
                        {
                            sachkonto.TypKonto = "S";

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);


                            // A sub-account is stored only when its record type is UK, and only
                            // together with its main account.
                            if (unterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // When the error answer is OK, only this row is skipped. Any other answer ends
                    // the import at once and leaves both lists unsorted.
                    if (sachkonto.ErrorResult(ex, Index).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            // Sorting parses every stored KONTO as Int64, so each one must be a plain integer by
            // this point.
            thirdPartyProvidersImport.ListeStammSachkonten =
                thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten =
                thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Imports customers and suppliers from the person account export, skipping the header.
        /// Each one is placed in ListeStammDebitoren or ListeStammKreditoren by its new number, and
        /// both lists are sorted at the end.
        /// </summary>
        void PersonenKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> list = Faktoren.PrepareData(path, new[] { "\t" }, encoding);

            long Index = 1;
            var List = list.Skip(1);
            foreach (string[] item in List)
            {
                Personenkonto personenkonto = new Personenkonto();
                Index++;
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.AltKonto = item[0].Replace("\"", "");

                    // Sonderfall
                    if (double.TryParse(personenkonto.AltKonto, out double S))
                    { personenkonto.AltKonto = S.ToString(); }

                    // Maps the number to the new chart. A numeric result is multiplied only when
                    // the person account multiplier is above 1, so 10000 with multiplier 10
                    // becomes 100000.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    bool Result = double.TryParse(personenkonto.KONTO, out double S1);

                    if (Result)
                    { if (faktoren.Multiplikator_Personenkonten > 1) { personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten); } }

                    // Non-numeric results are handled as for ledger accounts: listed as rejected
                    // without a chart change, otherwise dropped silently.
                    if (!Result)
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // A number outside the span from the debtor start to the creditor end
                        // triggers a prompt to the user. OK adds the account to the hint list and
                        // moves on; any other answer stops the person account import.
                        if
                        (
                            Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                            Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren
                        )
                        {
                            if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else { return; }
                        }
                    }
                    // Column 1 is the name, and columns 4 to 8 are street, postcode, town, country
                    // and VAT ID. An empty name is replaced so the account still has a label, and
                    // the short name repeats the name.
                    personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                    if (string.IsNullOrEmpty(personenkonto.BEZEICHNUNG)) { personenkonto.BEZEICHNUNG = "automatische Anlage"; }
                    personenkonto.KURZBEZ = personenkonto.BEZEICHNUNG;
                    personenkonto.STRASSE = item[4].Replace("\"", "");
                    personenkonto.PLZ = item[5].Replace("\"", "");
                    personenkonto.ORT = item[6].Replace("\"", "");
                    personenkonto.LAND = item[7].Replace("\"", "");
                    personenkonto.USTID = item[8].Replace("\"", "");
                    // Bank name, IBAN and SWIFT are taken from columns 9 to 11, each only when the
                    // row has that column.
                    if (item.Length > 9)
                    {
                        personenkonto.BANKNAME1 = item[9].Replace("\"", "");
                        if (item.Length > 10) { personenkonto.IBAN1 = item[10].Replace("\"", ""); }
                        if (item.Length > 11) { personenkonto.SWIFT1 = item[11].Replace("\"", ""); }
                    }


                    // Numbers below the creditor start are customers and all others are suppliers.
                    // For example, with a creditor start of 70000, 10500 would be a customer and
                    // 70100 a supplier.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // An OK answer skips this row only; any other answer ends the import and
                    // leaves both lists unsorted.
                    if (personenkonto.ErrorResult(ex, Index).ToString() == "OK") { continue; }
                    else { return; }
                }
            }

            thirdPartyProvidersImport.ListeStammDebitoren =
                thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren =
                thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Imports the booking export. The header row maps column names to their positions, every
        /// following row becomes one Buchung, and a row with a VAT account adds a second VAT
        /// booking directly after it.
        /// </summary>
        void Buchungen_lesen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            /// 1. Line
            ///           Buchungsnummer	Buchungsdatum	Belegdatum	Belegnummer     Sollkonto	Habenkonto	Buchungsbetrag	Buchungstext	USt-Konto Soll...
            // ------------------------------------------------------------------------------------------
            List<string[]> BuchungsListe = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            long Index = 0;
            // Maps column names to indexes. A name repeated in the header keeps its first
            // position, and columns missing from the header just leave their fields unset.
            Dictionary<string, int> Keys = new Dictionary<string, int>();                        
            foreach (var items in BuchungsListe)
            {
                // Index counts file rows. The header makes it 1, so the first data row reaches
                // ErrorResult as 2, matching its line in the file.
                if (Index == 0)
                {
                    if (Keys.Count == 0)
                    {
                        for (int i = 0; i < items.Length; i++)
                        {
                            if (!Keys.ContainsKey(items[i]))
                            {
                                Keys.Add(items[i], i);
                            }
                        }

                    }
                    Index++;
                    continue;
                }

                Buchung buchung = new Buchung();                
                Unterkonto unterkonto = new Unterkonto();
                string UstSollKonto = string.Empty;
                string UstHabenKonto = string.Empty;
                string UstSollBetrag = string.Empty;
                string UstHabenBetrag = string.Empty;
                

                Index++;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // All handling of a row sits inside this test, so without a Sollkonto column
                    // no booking is imported at all.
                    if (Keys.TryGetValue("Sollkonto", out int valueSoll))
                    {
                        buchung.AltKonto = items[valueSoll].Replace("\"", "");

                        if (double.TryParse(buchung.AltKonto, out double S))
                        { buchung.AltKonto = S.ToString(); }
                        
                        bool Ergebnis = double.TryParse(buchung.AltKonto, out double S1);
                        bool test1;
                        if (Ergebnis)
                        {
                            // The skip list is checked with the integer form when the account is
                            // numeric. A skipped row is dropped without a hint.
                            test1 = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            test1 = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        
                        if (test1)
                        {

                            continue;
                        }
                        
                        // Ermitteln_Konto resolves the new account and may mark the booking as
                        // rejected; a rejected booking goes to the hint list in the else branch at
                        // the end.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (!buchung.Abgelehnt)
                        {
                            if (Keys.TryGetValue("Habenkonto", out int valueHaben))
                            {
                                buchung.AltGegenkonto = items[valueHaben].Replace("\"", "");

                                
                                if (double.TryParse(buchung.AltGegenkonto, out double SH))
                                { buchung.AltGegenkonto = SH.ToString(); }

                                // The counter account is normalised and resolved the same way; a
                                // rejection here also ends the row with a hint.
                                buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }
                            }

                            if (Keys.TryGetValue("Buchungsnummer", out int value))
                            {
                                buchung.Buchungssatznummer = items[value].Replace("\"", "");
                            }
                            if (Keys.TryGetValue("Buchungsdatum", out int value2))
                            {
                                // The date arrives as day.month.two-digit year and gets a fixed
                                // century, so 15.03.24 becomes 15.03.2024. Only a date that parses
                                // sets the fiscal-year month and the calendar month and year.
                                string[] bDatum = items[value2].Replace("\"", "").Split('.');
                                buchung.BUCHUNGSDATUMTAG = bDatum[0] + "." + bDatum[1] + ".20" + bDatum[2];
                                if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime datum))
                                {
                                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                }
                            }
                            if (Keys.TryGetValue("Belegdatum", out int value3))
                            {
                                string[] BelegDatum = items[value3].Replace("\"", "").Split('.');
                                buchung.BELEGDATUM = BelegDatum[0] + "." + BelegDatum[1] + ".20" + BelegDatum[2];
                                // The document date is widened the same way and, when it parses,
                                // is checked against the booking date.
                                if (DateTime.TryParse(buchung.BELEGDATUM, out DateTime Result))
                                {
                                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                                }
                            }
                            if (Keys.TryGetValue("Belegnummer", out int value4))
                            {
                                buchung.BELEGNR = items[value4].Replace("\"", "");
                            }

                            if (Keys.TryGetValue("Buchungstext", out int value5))
                            {
                                buchung.BUCHUNGSTEXT = items[value5].Replace("\"", "");
                            }
                            // Cost centre and cost unit values are written to both sides. When the
                            // old chart maps the value, the mapped value replaces it on both
                            // sides; otherwise the raw value stays.
                            if (Keys.TryGetValue("KSt", out int value6))
                            {
                                buchung.KOST1 = items[value6].Replace("\"", "");
                                buchung.GKOST1 = items[value6].Replace("\"", "");

                                if (!string.IsNullOrEmpty(buchung.KOST1))
                                {
                                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                                    {
                                        buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                                        buchung.GKOST1 = buchung.KOST1;
                                    }
                                }
                            }
                            if (Keys.TryGetValue("KT", out int value7))
                            {
                                buchung.KOST2 = items[value7].Replace("\"", "");
                                buchung.GKOST2 = items[value7].Replace("\"", "");

                                if (!string.IsNullOrEmpty(buchung.KOST2))
                                {
                                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                                    {
                                        buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                                        buchung.GKOST2 = buchung.KOST2;
                                    }
                                }
                            }
                            if (Keys.TryGetValue("Buchungsbetrag", out int value8))
                            {
                                // The sign picks the side: a negative amount goes to BetragHaben
                                // and keeps its sign, anything else goes to BetragSoll. A zero
                                // amount ends the row, so neither the booking nor its VAT line is
                                // stored.
                                buchung.BETRAG = Convert.ToDouble(items[value8].Replace("\"", ""));
                                
                                if (buchung.BETRAG < 0) { buchung.BetragHaben = buchung.BETRAG; }
                                else { buchung.BetragSoll = buchung.BETRAG; }
                                
                                if (buchung.BETRAG == 0) { continue; }
                            }
                            // VAT accounts are converted like booking accounts, normalised through
                            // double and cut at the dot to keep only the main account. An empty
                            // column leaves the string empty, which later means no VAT booking.
                            if (Keys.TryGetValue("USt-Konto Soll", out int value9))
                            {
                                UstSollKonto = items[value9].Replace("\"", "");
                                if (!string.IsNullOrEmpty(UstSollKonto))
                                {
                                    UstSollKonto = kontenrahmen_Alt.Konverter_Konto_Buchungen(UstSollKonto, faktoren.KrWechselAktiv);
                                   
                                    if (double.TryParse(UstSollKonto, out double US))
                                    { UstSollKonto = US.ToString(); }
                                    
                                    string[] USTKONTO = UstSollKonto.Split('.');
                                    if (USTKONTO.Length > 1) { UstSollKonto = USTKONTO[0]; }
                                }
                            }
                            if (Keys.TryGetValue("USt-Konto Haben", out int value10))
                            {
                                UstHabenKonto = items[value10].Replace("\"", "");
                                if (!string.IsNullOrEmpty(UstHabenKonto))
                                {
                                    UstHabenKonto = kontenrahmen_Alt.Konverter_Konto_Buchungen(UstHabenKonto, faktoren.KrWechselAktiv);
                                    
                                    if (double.TryParse(UstHabenKonto, out double UH))
                                    { UstHabenKonto = UH.ToString(); }                                    

                                    string[] USTKONTO = UstHabenKonto.Split('.');
                                    if (USTKONTO.Length > 1) { UstHabenKonto = USTKONTO[0]; }
                                }
                            }
                            // VAT amounts are only normalised through a double round trip; they
                            // stay strings until the VAT booking is built.
                            if (Keys.TryGetValue("USt-Betrag Soll", out int value11))
                            {
                                UstSollBetrag = items[value11].Replace("\"", "");
                                if (!string.IsNullOrEmpty(UstSollBetrag))
                                {
                                    UstSollBetrag = Convert.ToString(Convert.ToDouble(UstSollBetrag));
                                }
                            }
                            
                            if (Keys.TryGetValue("USt-Betrag Haben", out int value12))
                            {
                                UstHabenBetrag = items[value12].Replace("\"", "");
                                if (!string.IsNullOrEmpty(UstHabenBetrag))
                                {
                                    UstHabenBetrag = Convert.ToString(Convert.ToDouble(UstHabenBetrag));
                                }
                            }
                                                        
                            // A booking that touches the carry-forward account for ledger,
                            // customer or supplier balances gets key 7. Its amount moves to
                            // BetragSaldovortrag and both sides are set to zero; every other
                            // booking gets key 4.
                            if
                            (
                                Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                                Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach
                            )
                            {
                                buchung.BUCHUNGSSL = "7";
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BetragSoll = 0;
                                buchung.BetragHaben = 0;
                            }
                            else if
                            (
                                Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                                Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb
                            )
                            {
                                buchung.BUCHUNGSSL = "7";
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BetragSoll = 0;
                                buchung.BetragHaben = 0;
                            }
                            else if
                            (
                                Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                                Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred
                            )
                            {
                                buchung.BUCHUNGSSL = "7";
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BetragSoll = 0;
                                buchung.BetragHaben = 0;
                            }
                            else
                            {
                                buchung.BUCHUNGSSL = "4";
                            }
                            // The main booking is added before its VAT line, so each VAT line
                            // follows its booking directly. When both VAT accounts are filled,
                            // only the Soll one is used.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            if (!string.IsNullOrEmpty(UstSollKonto))
                            {
                                Buchung_Ust_Soll(UstSollBetrag,UstSollKonto, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                            }
                            else if (!string.IsNullOrEmpty(UstHabenKonto))
                            {
                                Buchung_Ust_Haben(UstHabenBetrag,UstHabenKonto, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                            }
                        }
                        else
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors skip the row or end the import, as in the account imports. Bookings
                    // already added stay in the list.
                    if (buchung.ErrorResult(ex, Index).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            BuchungsListe.Clear();
        }
        /// <summary>
        /// Builds the VAT line for a Soll VAT account from new Buchung(buchung). The VAT account is
        /// posted against the original booking's account with the VAT amount unchanged, and both
        /// old numbers are set to 0.
        /// </summary>
        private void Buchung_Ust_Soll( string UstSollBetrag, string UstSollKonto,Buchung buchung, Faktoren faktoren,
                                                                            Kontenrahmen kontenrahmen_Alt,
                                                                            ThirdPartyProvidersImport thirdPartyProvidersImport)

        {
            Buchung buchungUmgekehrt = new Buchung(buchung);
            buchungUmgekehrt.AltKonto = "0";
            buchungUmgekehrt.KONTO = UstSollKonto;
            buchungUmgekehrt.GEGENKONTO = buchung.KONTO;
            buchungUmgekehrt.BETRAG = Convert.ToDouble(UstSollBetrag);
            // When the original booking has no account, the clearing account takes its place as
            // counter account.
            if (string.IsNullOrEmpty(buchungUmgekehrt.GEGENKONTO)) { buchungUmgekehrt.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }
            buchungUmgekehrt.AltGegenkonto = "0";
            thirdPartyProvidersImport.ListeBuchung.Add(buchungUmgekehrt);
        }
        /// <summary>
        /// Builds the VAT line for a Haben VAT account. The VAT account is posted against the
        /// original counter account, and the old numbers are set to 0 before the number is
        /// extended.
        /// </summary>
        private void Buchung_Ust_Haben(string UstHabenBetrag, string UstHabenKonto,Buchung buchung, Faktoren faktoren,
                                                                            Kontenrahmen kontenrahmen_Alt,
                                                                            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung buchungUmgekehrt = new Buchung(buchung);
            buchungUmgekehrt.AltKonto = "0";
            buchungUmgekehrt.AltGegenkonto = "0";
            buchungUmgekehrt.KONTO = UstHabenKonto;
            buchungUmgekehrt.GEGENKONTO = buchung.GEGENKONTO;
            // The VAT account is parsed as Int64 here, so it must be numeric; the extension sees
            // the old number 0 set just above.
            buchungUmgekehrt.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungUmgekehrt.KONTO), buchungUmgekehrt.AltKonto, faktoren);
            // The sign is flipped, so a VAT amount of 19 is stored as -19.
            buchungUmgekehrt.BETRAG = Convert.ToDouble(UstHabenBetrag) * -1;
            // An empty counter account on the original booking falls back to the clearing account.
            if (string.IsNullOrEmpty(buchungUmgekehrt.GEGENKONTO)) { buchungUmgekehrt.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }
            thirdPartyProvidersImport.ListeBuchung.Add(buchungUmgekehrt);
        }
    }
}
