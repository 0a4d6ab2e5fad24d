/*
 * Reads one third-party bookkeeping export, made of semicolon-separated text files, into this
 * toolbox's client, account and booking objects. CanConvert accepts a set of files only when the
 * journal, chart-of-accounts and client files are all named in it.
 * MandantenstammAusWirtschaftsjahr builds one Mandantenstamm from that export: the fiscal year
 * from the journal file name, the client address, seven key accounts found by their text, and the
 * lengths of the personal account numbers. DatenEinlesen then finds the chart and the journal
 * under faktoren.Path_Import and hands them to Kontenplan and Buchungen, which fill the lists of
 * the ThirdPartyProvidersImport passed in; Buchungen adds extra tax postings through
 * BuchungUstSoll and BuchungUstHaben. The encoding property is passed to every file read that this
 * class starts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Data;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for the export that EmbeddedProvider names "msu"; the constant properties below
    /// tell the caller which import options this provider offers.
    /// </summary>
    public class Msu : IThirdPartyProvider
    {
        #region Eigenschaften
        /// <summary>
        /// Fixed text returned to callers; no input changes it.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }


        /// <summary>
        /// The chk_ pairs are fixed: Buchungen, Debitoren, Kreditoren, Finanzbuchhaltung and
        /// Sachkonten are enabled and checked; Anlagenbuchhaltung, OpListen and SaldenListen are
        /// neither; Mandant is checked but not enabled, so it stays on.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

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
        /// Prefix handling is switched off here: every Praefix flag is false and both prefix values
        /// are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Used for the client, chart and personal account files read in
        /// MandantenstammAusWirtschaftsjahr and for the PrepareData calls in Kontenplan and
        /// Buchungen; a caller can set it before those calls to read files saved in another code
        /// page.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        /// <summary>
        /// The class does not override ToString, so this is the full type name; the calls to
        /// Split('.').Last() below reduce it to "Msu".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion
        #region Funktionen

        /// <summary>
        /// Looks only at file names, never at contents. Each name is lowercased and searched for a
        /// substring, so "Journal2023.txt", "KONTENRAHMEN.TXT" and "Mandant.txt" together give
        /// true, while the same set without a client file gives false; an empty sequence also gives
        /// false.
        /// </summary>
        public bool CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            string charsearch10 = "kontenrahmen";
            string charsearch11 = "journal";
            string charsearch12 = "mandant.txt";
            bool Kontenrahmen = false;
            bool Journal = false;
            bool mandant = false;


            foreach (string csvFiles in FremdanbieterInfos)
            {
                // FileInfo.Name drops the directory, so a folder called "journal" does not count
                // as a journal file.
                FileInfo csvFilesFileInfo = new FileInfo(csvFiles);

                if (csvFilesFileInfo.Name.ToLower().Contains(charsearch12))
                {
                    mandant = true; // Mandant ist enthalten
                }

                if (csvFilesFileInfo.Name.ToLower().Contains(charsearch11))
                {
                    Journal = true; // Journal ist enthalten
                }

                if (csvFilesFileInfo.Name.ToLower().Contains(charsearch10))
                {
                    Kontenrahmen = true; // Kontenrahmen ist enthalten
                }
            }

            // All three kinds must be present; any two of them are not enough.
            if (Journal && Kontenrahmen && mandant)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Builds a new list on each call, holding the single name "msu".
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> _EmbeddedProvider = new List<string>();
            _EmbeddedProvider.Add("msu");

            return _EmbeddedProvider;
        }
        /// <summary>
        /// True only when ProviderName equals "msu" exactly; the == comparison is ordinal and
        /// case-sensitive, so "MSU" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            EmbeddedProvider();

            foreach (string tmpProviderName in EmbeddedProvider())
            {
                if (tmpProviderName == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }
        /// <summary>
        /// Fills one Mandantenstamm step by step and returns it in a list; every return path adds
        /// exactly one element. Order of steps: provider check, journal count and fiscal year,
        /// client address, key accounts, personal account lengths, then an optional
        /// dtb_mandant2.csv file. Most failures are shown in message boxes and the method goes on
        /// with what it has.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            var ListReturn = new List<Mandantenstamm>();

            FileInfo fibu;
            string file = String.Empty;
            List<string> txtMandanten = new List<string>();

            // This single object collects everything below and is the one element returned.
            Mandantenstamm mandant = new Mandantenstamm();
            #region FremdanbieterCheckManuell
            // Only the exact value "manuell" runs the manual provider check, which decides Result;
            // any other value treats the provider as recognised.
            if (ErkennungArt == "manuell") //Auswahl manuell ermittelt
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else //ist automatisch immer gleich TRUE
            {
                mandant.Result = true;
            }
            #endregion
            #region Provider unbekannt:
            // When the manual check fails and ErrorResult gives "OK", the client returns with an
            // empty number. For any other answer the else branch is skipped, and control goes on
            // to the dtb_mandant2.csv step at the end with Result still false.
            if (!mandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    ListReturn.Add(mandant);
                    return ListReturn;
                }
            }
            #endregion
            else
            {
                #region AnzahlWirtschaftsjahre
                // The where clause tests the full path, so a file is matched even when only a
                // folder name holds "journal"; ToLower on the pattern changes nothing, as the
                // pattern is already lowercase.
                var ListJournal = new List<string>();
                ListJournal = (from files in Directory.EnumerateFiles(PathZeitraum, "journal*.txt".ToLower(), SearchOption.AllDirectories)
                               where files.ToLower().Contains("journal")
                               select files).ToList();
                // More than one journal file under PathZeitraum means more than one fiscal year;
                // the count and "Msu" go to Error_AnzahlJahre_Result, and the client comes back
                // with Result false and an empty number.
                if (ListJournal.Count > 1)
                {
                    mandant.Error_AnzahlJahre_Result(ListJournal.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ListJournal.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    ListReturn.Add(mandant);
                    return ListReturn;
                }

                // With no journal file, ListJournal[0] throws; the empty catch swallows it, and
                // Jahr keeps whatever value it had, so the fiscal-year dates below depend on that
                // value.
                try
                {
                    ListJournal = (from files in Directory.EnumerateFiles(PathZeitraum, "journal*.txt".ToLower(), SearchOption.AllDirectories)
                                   where files.ToLower().Contains("journal")
                                   select files).ToList();
                    fibu = new FileInfo(ListJournal[0]);
                    // The prefix is removed regardless of case, so "Journal2023.txt" and
                    // "journal2023.txt" both give "2023".
                    mandant.Jahr = Regex.Replace(fibu.Name, "journal", string.Empty, RegexOptions.IgnoreCase).Replace(".txt", string.Empty);

                    // Jahr must parse as a whole number: "Journal_2023.txt" leaves "_2023", and
                    // "Journal2023.TXT" leaves "2023.TXT" because this Replace is case-sensitive;
                    // both are cleared to empty here.
                    long myLong;
                    if (!long.TryParse(mandant.Jahr, out myLong))
                    {
                        mandant.Jahr = string.Empty;
                    }
                }
                catch (Exception) { }
                #endregion

                #region Mandant ermitteln

                try
                {
                    // Each file whose name ends in mandant.txt in any subfolder is read. Every
                    // data row writes the same fields of the one mandant, so the last row of the
                    // last file found wins.
                    foreach (string WirtschaftsjahrName in Directory.EnumerateFiles(PathZeitraum, "*mandant.txt".ToLower(), SearchOption.AllDirectories))
                    {
                        fibu = new FileInfo(WirtschaftsjahrName);
                        file = fibu.FullName;

                        try
                        {
                            // A read or parse error in one file shows a message and the loop goes
                            // on to the next file.
                            txtMandanten = (File.ReadAllLines(file, encoding )).ToList();

                            // Starts at 1, so the first line is treated as a header; a file with
                            // only that line sets nothing, and Result stays as it was.
                            for (int i = 1; i < txtMandanten.Count; i++)
                            {
                                // The new array is replaced at once by Split. A row with fewer
                                // than 10 fields throws at the first missing index; the fields
                                // assigned before that point keep their new values, and the rest
                                // of that file is skipped.
                                string[] AnzahlSpalten = new string[10];
                                AnzahlSpalten = txtMandanten[i].Split(';');

                                // Column 0 feeds both Name1 and Kurzbezeichnung. Quotes are
                                // stripped from every field, and the tax number also loses its
                                // slashes, so "12/345/67890" becomes "1234567890".
                                mandant.Name1 = AnzahlSpalten[0].Replace("\"", string.Empty);
                                mandant.Kurzbezeichnung = AnzahlSpalten[0].Replace("\"", string.Empty);
                                mandant.Strasse = AnzahlSpalten[1].Replace("\"", string.Empty);
                                mandant.Plz = AnzahlSpalten[2].Replace("\"", string.Empty);
                                mandant.Ort = AnzahlSpalten[3].Replace("\"", string.Empty);
                                mandant.Telefon1 = AnzahlSpalten[4].Replace("\"", string.Empty);
                                mandant.Fax = AnzahlSpalten[5].Replace("\"", string.Empty);
                                mandant.Email = AnzahlSpalten[6].Replace("\"", string.Empty);
                                mandant.UstID = AnzahlSpalten[7].Replace("\"", string.Empty);
                                mandant.Hauswaehrung = AnzahlSpalten[8].Replace("\"", string.Empty);
                                mandant.SteuerNummer = AnzahlSpalten[9].Replace("\"", string.Empty).Replace("/", string.Empty);

                               // The fiscal year is taken as the calendar year: Jahr "2023" gives
                               // WjBeginn "01.01.2023" and WjEnde "31.12.2023". With an empty Jahr
                               // these fields are left untouched.
                               if (!string.IsNullOrEmpty(mandant.Jahr))
                                {
                                    mandant.WjBeginnTag = "01";
                                    mandant.WjBeginnMonat = "01";
                                    mandant.WjBeginnJahr = mandant.Jahr;
                                    mandant.WjBeginn = mandant.WjBeginnTag + '.' + mandant.WjBeginnMonat+ '.' + mandant.WjBeginnJahr;

                                    mandant.WjEndeTag = "31";
                                    mandant.WjEndeMonat = "12";
                                    mandant.WjEndeJahr = mandant.Jahr;
                                    mandant.WjEnde = mandant.WjEndeTag + '.' + mandant.WjEndeMonat + '.' + mandant.WjEndeJahr;

                                }

                                // Records the folder of the client file and marks the client as
                                // found; this happens only for files that have at least one data
                                // row.
                                mandant.PathOriginalFibu = fibu.DirectoryName.ToString();
                                mandant.Provider = NameDerKlasse.Split('.').Last();
                                mandant.Result = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion

                #region Sachkontenrahmen
                // One try covers both the chart of accounts and the personal account lengths. Any
                // exception here, including a short row or a non-numeric account, shows its message
                // and skips the rest, including the Result check further down.
                try
                {
                    var Kontenrahmen = new List<string>();
                    var SplittKontote = new List<string>();

                    // Only a file named exactly kontenrahmen.txt (the file system decides case) is
                    // used, and only the first match.
                    Kontenrahmen = (from files in Directory.EnumerateFiles(PathZeitraum, "kontenrahmen.txt".ToLower(), SearchOption.AllDirectories)
                                    where files.ToLower().Contains("kontenrahmen")
                                    select files).ToList();
                    if (Kontenrahmen.Count > 0)
                    {
                        // Column 1 holds the account text that is searched, and column 0 holds the
                        // account number that is taken.
                        int iSpalte = 1;
                        int Division = 0;
                        string Bank_Konto = string.Empty;
                        string Finanzen_Konto = string.Empty;
                        string Finanzen_Konto2 = string.Empty;
                        string Kasse_Konto = string.Empty;
                        string Edv_Konto = string.Empty;
                        string Kasse_Konto2 = string.Empty;
                        string Kapital_Konto = string.Empty;
                        SplittKontote = (File.ReadAllLines(Kontenrahmen[0],encoding)).ToList();
                        // Each of the seven searches scans all rows, the header included, and
                        // stops at the first row whose lowercased, unquoted text starts with its
                        // prefix. The number is normalised through Int64, so "\"01200\"" gives
                        // "1200". If no row matches, the value stays empty. A row with only one
                        // field, or a matched row whose number is not an integer, throws and ends
                        // this whole block.
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank_Konto = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Bank_Konto = Convert.ToString(Convert.ToInt64(Bank_Konto));

                                break;
                            }
                        }
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Finanzen_Konto = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Finanzen_Konto = Convert.ToString(Convert.ToInt64(Finanzen_Konto));

                                break;
                            }
                        }
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Finanzen_Konto2 = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Finanzen_Konto2 = Convert.ToString(Convert.ToInt64(Finanzen_Konto2));

                                break;
                            }
                        }
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse_Konto = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Kasse_Konto = Convert.ToString(Convert.ToInt64(Kasse_Konto));

                                break;
                            }
                        }
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                Edv_Konto = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Edv_Konto = Convert.ToString(Convert.ToInt64(Edv_Konto));
                                break;
                            }
                        }
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            // The prefix holds a comma, a space and an "ä". It matches only when
                            // the file decodes correctly with the encoding property.
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                Kapital_Konto = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Kapital_Konto = Convert.ToString(Convert.ToInt64(Kapital_Konto));

                                break;
                            }
                        }

                        // This last search fills Kasse_Konto2, the final argument passed to
                        // SkrParameter.
                        for (int i = 0; i < SplittKontote.Count; i++)
                        {
                            if (SplittKontote[i].Split(';').ElementAt(iSpalte).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                Kasse_Konto2 = SplittKontote[i].Split(';').ElementAt(Division).Replace("\"", string.Empty);
                                Kasse_Konto2 = Convert.ToString(Convert.ToInt64(Kasse_Konto2));

                                break;
                            }
                        }

                        // The seven values go over in this order; any account that was not found
                        // is passed as an empty string.
                        mandant.SkrParameter(mandant, Bank_Konto, Finanzen_Konto, Finanzen_Konto2, Kasse_Konto, Edv_Konto, Kapital_Konto, Kasse_Konto2);
                        // LaengeSachkonten is read after SkrParameter has run; a non-empty value
                        // marks the ledger account length as "ermittelt".
                        if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
                        {
                            mandant.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    #endregion
                    #region Personen

                    var KreditorenFiles = new List<string>();
                    var DebitorenFiles = new List<string>();
                    var KreditorenKontenliste = new List<string>();
                    var DebitorenKontenliste = new List<string>();
                    List<int> DebitorenKontoLaengen = new List<int>();
                    List<int> KreditorenKontoLaengen = new List<int>();
                    List<int> SachkontoKontoLaengen = new List<int>();

                    // Only the first creditor file is read, and every line of it counts, the
                    // header included. Column 0 is unquoted. Numeric values are reformatted
                    // through double, which drops leading zeros: "007001" becomes "7001", length
                    // 4. A header text such as "Konto" stays as it is and adds length 5.
                    KreditorenFiles = (from files in Directory.EnumerateFiles(PathZeitraum, "kreditoren*.txt".ToLower(), SearchOption.AllDirectories)
                                       where files.ToLower().Contains("kreditoren")
                                       select files).ToList();
                    if (KreditorenFiles.Count > 0)
                    {
                        KreditorenKontenliste = (File.ReadAllLines(KreditorenFiles[0],encoding)) .ToList();
                        foreach (var SplitKreditoren in KreditorenKontenliste)
                        {
                            string HinweisAUDI2 = SplitKreditoren.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double myDouble;
                            if (double.TryParse(HinweisAUDI2, out myDouble))
                            {
                                HinweisAUDI2 = myDouble.ToString();
                            }
                            KreditorenKontoLaengen.Add(HinweisAUDI2.Length);
                            // Each creditor length also goes into SachkontoKontoLaengen, and each
                            // debtor length below does the same, so that list combines both
                            // personal account files.
                            SachkontoKontoLaengen.Add(HinweisAUDI2.Length);
                        }
                    }

                    // Cleared whether or not a creditor file was found, before the debtor file is
                    // read.
                    KreditorenKontenliste.Clear();
                    KreditorenFiles.Clear();

                    DebitorenFiles = (from files in Directory.EnumerateFiles(PathZeitraum, "debitoren*.txt".ToLower(), SearchOption.AllDirectories)
                                      where files.ToLower().Contains("debitoren")
                                      select files).ToList();
                    if (DebitorenFiles.Count > 0)
                    {
                        DebitorenKontenliste = (File.ReadAllLines(DebitorenFiles[0], encoding)).ToList();
                        foreach (var SplitDebitoren in DebitorenKontenliste)
                        {
                            string HinweisAUDI2 = SplitDebitoren.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double myDouble;
                            if (double.TryParse(HinweisAUDI2, out myDouble))
                            {
                                HinweisAUDI2 = myDouble.ToString();
                            }
                            DebitorenKontoLaengen.Add(HinweisAUDI2.Length);
                            SachkontoKontoLaengen.Add(HinweisAUDI2.Length);

                        }
                    }

                    // Receives every collected length; an empty list stands for a file that is
                    // missing.
                    mandant.Personen_Laengen(mandant, DebitorenKontoLaengen, KreditorenKontoLaengen, SachkontoKontoLaengen);

                    // Result was true when this branch began, and the code here only sets it to
                    // true, so a false value comes from the calls on mandant above. It returns the
                    // client with an empty number and skips the dtb_mandant2.csv step.
                    if (!mandant.Result)
                    {
                        mandant.Mandantennummer = string.Empty;
                        ListReturn.Add(mandant);
                        return ListReturn;
                    }

                    DebitorenKontoLaengen.Clear();
                    KreditorenKontoLaengen.Clear();
                    SachkontoKontoLaengen.Clear();
                    DebitorenFiles.Clear();
                    DebitorenKontenliste.Clear();
                    Kontenrahmen.Clear();
                    SplittKontote.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion
            }

            // Runs after either branch, unless an earlier return came first. It searches all
            // subfolders for dtb_mandant2.csv and, if one exists, passes the matching paths to
            // MandantenstammGespeichert. Nothing catches a directory error here, so it reaches the
            // caller.
            List<string> tmpMandantFiles = (from files in Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories)
                                            where files.ToLower().Contains("dtb_mandant2")
                                            select files).ToList();
            if (tmpMandantFiles.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, tmpMandantFiles);
            }
            ListReturn.Add(mandant);

            return ListReturn;
        }
        /// <summary>
        /// Picks the chart and journal paths from every .txt file under Path_Import, then reads the
        /// chart before the bookings. When several files qualify, the last one enumerated
        /// overwrites the path found earlier.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fibu;
            string pathKontePlan = String.Empty;
            string pathBuchungen = String.Empty;

            foreach (string csvFiles in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                fibu = new FileInfo(csvFiles);
                string file = fibu.Name;
                // The chart needs the exact name kontenrahmen.txt in any case, and is kept only if
                // debtors, creditors or ledger accounts are selected; the journal needs only
                // "journal" in its name and a selected Buchungen option.
                if (file.ToLower().Equals("kontenrahmen.txt"))
                {
                    if ((faktoren.Chk_Debitoren == true || faktoren.Chk_Kreditoren == true || faktoren.Chk_Sachkonten == true))
                    {
                        pathKontePlan = fibu.FullName;
                    }

                }
                else if (file.ToLower().Contains("journal"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        pathBuchungen = fibu.FullName;
                    }

                }
            }

            if (!string.IsNullOrEmpty(pathKontePlan))
            {
                Kontenplan(pathKontePlan, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);

            }
            if (!string.IsNullOrEmpty(pathBuchungen))
            {
                Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Turns each chart row into a ledger account, possibly with a subaccount, or into a debtor
        /// or creditor, and adds it to thirdPartyProvidersImport. The lists are then sorted by
        /// number and freed of duplicate numbers. printNumber counts data rows from 1, so
        /// ErrorResult can name the row that failed.
        /// </summary>
        private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int printNumber = 0;
            List<string[]> data = Faktoren.PrepareData(path, new[] { ";" },encoding);

            foreach (string[] rows in data.Skip(1))
            {
                printNumber++;

                Sachkonto stammSachkonto = new Sachkonto();
                Unterkonto stammUnterkonto = new Unterkonto();
                Personenkonto stammPersonenkonto = new Personenkonto();
                try
                {
                    #region Spalte: 0 = Konto  1 = KONTOTEXT1  2 = KONTOTEXT2  3 = Abschluss  4 = Konto_2

                    // Parsing column 0 as Int64 strips quotes and leading zeros, so "\"01200\""
                    // becomes "1200". A non-numeric value throws to the catch below, even for rows
                    // the next check would skip.
                    string TORDEREL_Konto_1 = Convert.ToInt64(rows[0].Replace("\"", "")).ToString();
                    // Rows whose column 2 is empty after the quotes are removed are skipped
                    // without any message.
                    if (rows[2].Replace("\"", "") == "")
                    {
                        continue;
                    }
                    #region Sachkonto
                    // The digit count decides the kind: with Alt_Skr_Laenge_Personenkonten at 5,
                    // "1200" (4 digits) is a ledger account and "10001" (5 digits) a personal
                    // account.
                    if (Convert.ToInt64(TORDEREL_Konto_1.Length) < faktoren.Alt_Skr_Laenge_Personenkonten)
                    {
                        stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        stammSachkonto.AltKonto = TORDEREL_Konto_1;

                        double myDouble;
                        if (double.TryParse(stammSachkonto.AltKonto, out myDouble))
                        {
                            stammSachkonto.AltKonto = myDouble.ToString();
                        }

                        // A result that is not numeric means the account could not be converted.
                        // Without KrWechselAktiv the account is flagged Abgelehnt and recorded;
                        // with it, the row is dropped without a record. Both lists are reached
                        // through the type name, so they are static and shared, and they are not
                        // part of the instance passed in.
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double tmpStammSachkonto;
                        if (!double.TryParse(stammSachkonto.KONTO, out tmpStammSachkonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammSachkonto.Abgelehnt = true;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        stammSachkonto.KURZBEZ = rows[1].Replace("\"", "");
                        stammSachkonto.BEZEICHNUNG = rows[1].Replace("\"", "");

                        // A converted number with a dot, such as "1200.1", is split: "1200" stays
                        // the ledger account, "1" becomes a subaccount that gets the text, and the
                        // ledger account's own names are cleared.
                        string[] BezeichnungArray = stammSachkonto.KONTO.Split('.');
                        if (BezeichnungArray.Length > 1)
                        {
                            stammSachkonto.KONTO = BezeichnungArray[0];

                            stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                                                         faktoren.Wj_Beginn,
                                                                         BezeichnungArray[1],
                                                                         stammSachkonto.BEZEICHNUNG,
                                                                         BezeichnungArray[0]);

                            stammSachkonto.KURZBEZ = "";
                            stammSachkonto.BEZEICHNUNG = "";
                        }

                        double tmpDouble;
                        // The account number is extended only when KONTO is numeric.
                        if (double.TryParse(stammSachkonto.KONTO, out tmpDouble))
                        {
                            stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);

                        // This Unterkonto is new for each row; it is added only when its
                        // SATZARTUKTO is "UK", and rows without a dot never pass it to
                        // UnterkontoSachkontoErmitteln.
                        if (stammUnterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                        }
                    }
                    #endregion
                    else
                    #region Personenkonto
                    {
                        stammPersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stammPersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        stammPersonenkonto.AltKonto = TORDEREL_Konto_1;

                        double myDouble;
                        if (double.TryParse(stammPersonenkonto.AltKonto, out myDouble))
                        {
                            stammPersonenkonto.AltKonto = myDouble.ToString();
                        }

                        // Non-numeric results follow the same rule as for ledger accounts: they
                        // are recorded as Abgelehnt without KrWechselAktiv and dropped without a
                        // record with it.
                        stammPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammPersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double tmpKonto;
                        if (!double.TryParse(stammPersonenkonto.KONTO, out tmpKonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammPersonenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammPersonenkonto);
                                continue;

                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        // A multiplier above 1 scales the number, for example 10001 × 10 gives
                        // 100010; values of 1 or less leave it as it is.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            stammPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The number must lie between Neu_Skr_Von_Debitoren and
                        // Neu_Skr_Bis_Kreditoren, both inclusive. Outside that range, an OK answer
                        // records the account and skips the row; any other answer leaves
                        // Kontenplan at once, so the sorting below does not run.
                        if (Convert.ToInt64(stammPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                            Convert.ToInt64(stammPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (stammPersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammPersonenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }


                        stammPersonenkonto.KURZBEZ = rows[1].Replace("\"", "");
                        stammPersonenkonto.BEZEICHNUNG = rows[1].Replace("\"", "");

                        // Only numbers strictly between Neu_Skr_Bis_Sachkonten and
                        // Neu_Skr_Von_Kreditoren become debtors. With 9999 and 70000 as those
                        // limits, 10000 is a debtor and 70000 a creditor.
                        if (Convert.ToInt64(stammPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && 
                            Convert.ToInt64(stammPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(stammPersonenkonto);
                        }
                        else
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(stammPersonenkonto);
                        }
                    }
                    #endregion
                    #endregion
                }
                catch (Exception ex)
                {
                    // An "OK" result goes on with the next row; any other result leaves the method
                    // and skips the sorting and duplicate removal.
                    if (stammSachkonto.ErrorResult(ex, printNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            data.Clear();
            #region Sortieren

            // Sorting uses the numeric value, and LINQ's OrderBy is stable. GroupBy then keeps the
            // first entry of each number in sorted order, so of two rows with account 1200 the one
            // added first keeps its names. A non-numeric KONTO throws before the assignment, which
            // leaves that list and, in this block, the subaccount list unsorted.
            try
            {
                var SortStammSach = from StammSachkonto in thirdPartyProvidersImport.ListeStammSachkonten
                                    orderby Convert.ToInt64(StammSachkonto.KONTO)
                                    select StammSachkonto;
                thirdPartyProvidersImport.ListeStammSachkonten = SortStammSach.ToList();
                //Konten im Stammdatenverzeichnis dürfen nicht doppelt sein
                var br = thirdPartyProvidersImport.ListeStammSachkonten.GroupBy(x => x.KONTO).Select(y => y.First());

                thirdPartyProvidersImport.ListeStammSachkonten = br.ToList();
                var SortStammUnterkonto = from StammUnterkonto in thirdPartyProvidersImport.ListeStammUnterkonten
                                          orderby Convert.ToInt64(StammUnterkonto.KONTO)
                                          select StammUnterkonto;
                thirdPartyProvidersImport.ListeStammUnterkonten = SortStammUnterkonto.ToList();
                //Konten im Stammdatenverzeichnis dürfen nicht doppelt sein
                var brUnterkonto = thirdPartyProvidersImport.ListeStammUnterkonten.GroupBy(x => x.KONTO).Select(y => y.First());

                thirdPartyProvidersImport.ListeStammUnterkonten = brUnterkonto.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
            // Debtors and creditors share one try, so an error in the debtor sort also leaves the
            // creditor list unsorted.
            try
            {
                var SortDebitoren = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren
                                    orderby Convert.ToInt64(StammDebitoren.KONTO)
                                    select StammDebitoren;
                thirdPartyProvidersImport.ListeStammDebitoren = SortDebitoren.ToList();

                var SortKreditoren = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren
                                     orderby Convert.ToInt64(StammKreditoren.KONTO)
                                     select StammKreditoren;
                thirdPartyProvidersImport.ListeStammKreditoren = SortKreditoren.ToList();

                //Konten im Stammdatenverzeichnis dürfen nicht doppelt sein
                var Debitoren = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammDebitoren = Debitoren.ToList();
                //Konten im Stammdatenverzeichnis dürfen nicht doppelt sein
                var Kreditoren = thirdPartyProvidersImport.ListeStammKreditoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammKreditoren = Kreditoren.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Personenkonten");
            }
            #endregion
        }
        /// <summary>
        /// Turns each journal row into a Buchung plus up to two tax postings. For both the account
        /// and the counter account: an empty column uses Neu_Skr_VerrechnungsKonto, a numeric value
        /// is normalised, and an account that SkipKonto_Check reports drops the whole row. A
        /// rejected conversion goes to the static hint list. A zero amount drops the row.
        /// </summary>
        public void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int printNumber = 0;
            List<string[]> data = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            foreach (string[] rows in data.Skip(1))
            {
                printNumber++;

                Buchung ListBuchung = new Buchung();
                Unterkonto stammUnterkonto = new Unterkonto();
                try
                {
                    #region Spalte: 0 = Buchungssatznummer 1 = Belegnummer 2 = Belegdatum 3 = Buchungstext 4 = Betrag 5 = Konto 6 = Betrag Soll 7 = Gegenkonto 8 = Betrag Haben 9-12 = Steuer
                    ListBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    ListBuchung.Buchungssatznummer = rows[0].Replace("\"", "");
                    ListBuchung.SortNumber = ListBuchung.Buchungssatznummer;
                    // For the one ZalvoVo value tested here, ignoring case, BELEGNR2 also gets the
                    // booking set number.
                    if (faktoren.ZalvoVo.ToLower() == "addison")
                    {
                        ListBuchung.BELEGNR2 = ListBuchung.SortNumber;
                    }


                    if (string.IsNullOrEmpty(rows[5].Replace("\"", "")))
                    {
                        ListBuchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else
                    {
                        ListBuchung.AltKonto = rows[5].Replace("\"", "");
                    }

                    // The round trip through double removes leading zeros, so "01200" is turned
                    // into "1200" before the skip check and the conversion.
                    double myDouble;
                    if (double.TryParse(ListBuchung.AltKonto, out myDouble))
                    {
                        ListBuchung.AltKonto = myDouble.ToString();
                    }
                    bool skipKonto = false;
                    // A numeric account is passed to SkipKonto_Check as Int64 text, and any other
                    // value as it is.
                    if (double.TryParse(ListBuchung.AltKonto, out myDouble))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(ListBuchung.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(ListBuchung.AltKonto);
                    }

                    if (skipKonto)
                    {
                        continue;
                    }

                    // The same Unterkonto is passed to both Ermitteln calls. Abgelehnt is checked
                    // after each one, so a rejected account never reaches the counter-account
                    // step.
                    ListBuchung.KONTO = ListBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammUnterkonto).ToString();

                    if (ListBuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(ListBuchung);
                        continue;
                    }

                    if (string.IsNullOrEmpty(rows[7].Replace("\"", "")))
                    {
                        ListBuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else
                    {
                        ListBuchung.AltGegenkonto = rows[7].Replace("\"", "");
                    }
                    if (double.TryParse(ListBuchung.AltGegenkonto, out myDouble))
                    {
                        ListBuchung.AltGegenkonto = myDouble.ToString();
                    }
                    skipKonto = false;
                    if (double.TryParse(ListBuchung.AltGegenkonto, out myDouble))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(ListBuchung.AltGegenkonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(ListBuchung.AltGegenkonto);
                    }
                    if (skipKonto)
                    {
                        continue;
                    }

                    ListBuchung.GEGENKONTO = ListBuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, stammUnterkonto).ToString();

                    if (ListBuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(ListBuchung);
                        continue;
                    }

                    // A zero total drops the whole row, its tax postings included.
                    ListBuchung.BETRAG = Convert.ToDouble(rows[4].Replace("\"", ""));
                    if (ListBuchung.BETRAG == 0) continue;

                    ListBuchung.BetragSoll = Convert.ToDouble(rows[6].Replace("\"", ""));
                    ListBuchung.BetragHaben = Convert.ToDouble(rows[8].Replace("\"", ""));
                    ListBuchung.BELEGNR = rows[1].Replace("\"", "");

                    ListBuchung.BELEGDATUM = rows[2].Replace("\"", "");
                    // BUCHUNGSDATUMTAG is the document date text itself. For a date that parses as
                    // 15 March 2023, WjMonat is 3, KaldenderJahrJahr "2023" and KaldenderJahrMonat
                    // "3", with no leading zero.
                    ListBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(ListBuchung.BELEGDATUM), faktoren);
                    ListBuchung.BUCHUNGSDATUMTAG = ListBuchung.BELEGDATUM;
                    ListBuchung.WjMonat = (DateTime.Parse(ListBuchung.BUCHUNGSDATUMTAG).Month);
                    ListBuchung.KaldenderJahrJahr = (DateTime.Parse(ListBuchung.BUCHUNGSDATUMTAG).Year).ToString();
                    ListBuchung.KaldenderJahrMonat = (DateTime.Parse(ListBuchung.BUCHUNGSDATUMTAG).Month).ToString();

                    // Semicolons in the text become hyphens, so the text cannot split a
                    // semicolon-separated line.
                    ListBuchung.BUCHUNGSTEXT = rows[3].Replace("\"", "").Replace(";", "-");


                    // Columns 9 and 10 hold the account and amount of the Soll tax posting, and 11
                    // and 12 those of the Haben posting. A row with fewer than 13 fields throws
                    // here, before anything is added to the list.
                    ListBuchung.BU_FREIESFELD9 = rows[9].Replace("\"", "");
                    ListBuchung.BU_FREIESFELD10 = rows[10].Replace("\"", "");
                    ListBuchung.BU_FREIESFELD11 = rows[11].Replace("\"", "");
                    ListBuchung.BU_FREIESFELD12 = rows[12].Replace("\"", "");


                    // The Int64 conversion throws for a non-numeric AltKonto, even one that
                    // Ermitteln_Konto accepted; the catch below then handles the row.
                    ListBuchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(ListBuchung.AltKonto), faktoren);

                    ListBuchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(ListBuchung.AltGegenkonto), faktoren);


                    // If either side equals the Neu_Skr_Sv_Sach, _Deb or _Kred account, BUCHUNGSSL
                    // becomes "7" and the amount is copied to BetragSaldovortrag; every other
                    // booking gets "4". Accounts above Int32.MaxValue throw here.
                    if (Convert.ToInt32(ListBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                               Convert.ToInt32(ListBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        ListBuchung.BUCHUNGSSL = "7";
                        ListBuchung.BetragSaldovortrag = ListBuchung.BETRAG;
                    }
                    else if (Convert.ToInt32(ListBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                             Convert.ToInt32(ListBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        ListBuchung.BUCHUNGSSL = "7";
                        ListBuchung.BetragSaldovortrag = ListBuchung.BETRAG;
                    }
                    else if (Convert.ToInt32(ListBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                             Convert.ToInt32(ListBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        ListBuchung.BUCHUNGSSL = "7";
                        ListBuchung.BetragSaldovortrag = ListBuchung.BETRAG;
                    }
                    else
                    {
                        ListBuchung.BUCHUNGSSL = "4";
                    }

                    // The main booking is added before its tax postings, so in ListeBuchung it
                    // comes first, then the Soll posting, then the Haben posting.
                    thirdPartyProvidersImport.ListeBuchung.Add(ListBuchung);
                    #region Buchung UST vorhanden
                    // A tax posting is made only when its account column is non-empty after quote
                    // removal; its amount is checked later in the helper.
                    if (ListBuchung.BU_FREIESFELD9 != "")
                    {
                        BuchungUstSoll(ListBuchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }

                    if (ListBuchung.BU_FREIESFELD11 != "")
                    {
                        BuchungUstHaben(ListBuchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }

                    #endregion
                    #endregion
                }
                catch (Exception ex)
                {
                    // An "OK" result goes on with the next row; any other result stops the import
                    // of the remaining rows.
                    if (ListBuchung.ErrorResult(ex, printNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            data.Clear();
        }
        /// <summary>
        /// Adds a Soll tax posting built from a copy of the main booking. The tax account from
        /// column 9 is converted and extended, the main booking's KONTO becomes the counter
        /// account, and column 10 is the amount. For example, account 1200 with tax account 1576
        /// and amount 19 gives a posting of 19 on 1576 against 1200. A zero amount adds nothing. A
        /// conversion error throws into Buchungen's catch after the main booking has already been
        /// added.
        /// </summary>
        private void BuchungUstSoll(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            Buchung ListBuchung = new Buchung(buchung);

            // Saved before KONTO is overwritten, because it becomes the counter account.
            string konto = ListBuchung.KONTO;

            // AltKonto "0" is the old account passed to the number extension.
            ListBuchung.AltKonto = "0";
            ListBuchung.KONTO = ListBuchung.BU_FREIESFELD9;
            ListBuchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(ListBuchung.KONTO, faktoren.KrWechselAktiv);
            ListBuchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(ListBuchung.KONTO), ListBuchung.AltKonto, faktoren);

            ListBuchung.GEGENKONTO = konto;

            ListBuchung.BETRAG = Convert.ToDouble(ListBuchung.BU_FREIESFELD10);
            if (ListBuchung.BETRAG == 0) { return; }

            thirdPartyProvidersImport.ListeBuchung.Add(ListBuchung);
        }
        /// <summary>
        /// Adds a Haben tax posting: the tax account from column 11 becomes KONTO, the main
        /// booking's counter account is kept, and the amount from column 12 is negated.
        /// </summary>
        private void BuchungUstHaben(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            Buchung ListBuchung = new Buchung(buchung);

            string gegenkonto = ListBuchung.GEGENKONTO;

            ListBuchung.AltKonto = "0";
            ListBuchung.KONTO = ListBuchung.BU_FREIESFELD11;
            ListBuchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(ListBuchung.KONTO, faktoren.KrWechselAktiv);
            ListBuchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(ListBuchung.KONTO), ListBuchung.AltKonto, faktoren);

            ListBuchung.GEGENKONTO = gegenkonto;
            // The sign is flipped, so 19 in column 12 gives -19; a zero amount adds nothing.
            ListBuchung.BETRAG = Convert.ToDouble(ListBuchung.BU_FREIESFELD12) * -1;
            if (ListBuchung.BETRAG == 0) { return; }

            thirdPartyProvidersImport.ListeBuchung.Add(ListBuchung);
        }

        #endregion

    }
}
