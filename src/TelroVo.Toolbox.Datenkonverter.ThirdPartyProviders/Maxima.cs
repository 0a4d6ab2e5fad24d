/*
 * Reads the semicolon-separated text exports of a third-party accounting program and turns them
 * into the converter's client, master-data, posting and balance lists. CanConvert and SetControls
 * let the host choose this provider from a file list or from a name.
 * MandantenstammAusWirtschaftsjahr then builds one client record from the export folder: name,
 * fiscal year, bank, transit and cash accounts, and personal-account lengths. DatenEinlesen
 * finally locates the individual files and runs the readers for personal accounts, ledger
 * accounts, postings and balances in that order. All readers share the old chart passed in as
 * kontenrahmen_Alt, whose skip dictionary is filled before and during reading and then used to
 * drop postings and balances. Results are appended to the ThirdPartyProvidersImport instance, and
 * rejected accounts go to its static hint lists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider whose get-only properties give the host fixed UI and processing settings, while the
    /// settable properties hold whatever the caller assigns. Apart from those properties, no state
    /// is kept between calls.
    /// </summary>
    class Maxima : IThirdPartyProvider
    {
        /// <summary>
        /// Code page for every file the readers and the client scan open. Changing it changes how
        /// umlauts in names and descriptions are decoded.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding("Windows-1252");
        /// <summary>
        /// Fixed processing mode. It fits Buchungen, which books every imported line against
        /// Neu_Skr_VerrechnungsKonto instead of the contra account in the file.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling is reported as supported, in line with the cost-centre columns Buchungen
        /// reads into KOST1 and KOST2. Tax keys are reported as not supported.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Fixed checkbox states for the host form. Ledger accounts, debtors, creditors, postings
        /// and balance lists are enabled and ticked. Client data is ticked but locked, and asset
        /// accounting and open-item lists are off and locked.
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
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Further fixed switches: no document processing and free fields on, which Buchungen fills
        /// as BU_FREIESFELD1 to 3. Account-number prefixes are off, so both prefix values are 0.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int  Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int  Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Uses the default object.ToString, which returns the full type name. Callers split at
        /// dots and keep the last part to get the bare class name used as provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #region <--- Geerbte Methoden --->
        /// <summary>
        /// Returns true only when the file list contains all four kinds of export: a name
        /// containing "kontobuchungen", one containing "sachkontenstamm", one containing
        /// "mvz-susaverkehrszahlen", and a file named exactly "index.xml". Names are lower-cased
        /// first, so case is ignored, and directory parts are never examined. An empty list, or a
        /// list missing any one kind, gives false. For example, postings plus balances alone leave
        /// the chart and index flags false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string namePattern_Buchungen = "kontobuchungen";
            string namePattern_Sachkontenstamm = "sachkontenstamm";
            string namePattern_Saldenliste = "mvz-susaverkehrszahlen";

            string namePattern_Beraternummer = "index.xml";
            
            bool FileResult_Buchungen = false;
            bool FileResult_Kontenstamm = false;
            bool FileResult_Salden = false;

            bool FileResult_Corpo = false;

            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(item);

                if (fi.Name.ToLower().Contains(namePattern_Buchungen)) { FileResult_Buchungen = true; }
                if (fi.Name.ToLower().Contains(namePattern_Sachkontenstamm)) { FileResult_Kontenstamm = true; }
                if (fi.Name.ToLower().Contains(namePattern_Saldenliste)) { FileResult_Salden = true; }

                // Unlike the other three checks, this compares the whole file name, so a name that
                // merely contains "index.xml" does not count.
                if (fi.Name.ToLower().Equals(namePattern_Beraternummer)) { FileResult_Corpo = true; }
            }

            // Non-short-circuit AND of the four flags; every one of them must have been set by
            // some file in the list.
            bool FileConvert = FileResult_Buchungen & FileResult_Kontenstamm & FileResult_Corpo & FileResult_Salden;
            return FileConvert;
        }

        /// <summary>
        /// Names this class answers to; SetControls compares the requested provider name against
        /// this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> EmbeddedProvider = new List<string>()
            {
                "Maxima"
            };
            return EmbeddedProvider;
        }

        /// <summary>
        /// Returns true when ProviderName equals a name from EmbeddedProvider. The == comparison is
        /// ordinal and case-sensitive, so a name that differs only in case gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Result = false;

            List<string> EmbeddedProvider = this.EmbeddedProvider();

            foreach (var item in this.EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Result = true;
                    break;
                }
            }

            return Result;
        }

        /// <summary>
        /// Builds a single client record from the export folder PathZeitraum and returns it in a
        /// one-element list. In manual mode Analyse.FremdanbieterCheckManuell decides whether the
        /// folder fits; in automatic mode the folder is accepted outright. The record is then
        /// filled in stages: the index-file count, the client-data file, the ledger master and the
        /// personal-account master. Failed lookups leave fields unset rather than aborting. A
        /// returned record with Result false and an empty Mandantennummer means the folder cannot
        /// be used.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse CheckResult = new Analyse();

            List<Mandantenstamm> list_Mandant_Stamm = new List<Mandantenstamm>();
            List<string> DirectoryFolderExist = new List<string>();

            FileInfo fileinfo;
            Mandantenstamm mandant = new Mandantenstamm();
            List<string> list_lines_Head = new List<string>();
            List<string> list_lines_Content = new List<string>();

            List<int> list_Kontensache = new List<int>();

            List<int> list_Kontenlaenge_Debitoren = new List<int>();
            List<int> list_Kontenlaenge_Kreditoren = new List<int>();

            // In manual mode FremdanbieterCheckManuell receives the record and sets its Result
            // flag; any other ErkennungArt value marks the record valid straight away.
            if (ErkennungArt == "manuell") { CheckResult.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant); }
            else { mandant.Result = true; }

            if (mandant.Result == false)
            {
                // When the manual check fails and ErrorResult answers OK, the record is returned
                // at once with an empty client number, so the caller can tell it apart from a
                // detected client.
                if (CheckResult.ErrorResult(ProviderName).ToString() == "OK") { mandant.Mandantennummer = string.Empty;  list_Mandant_Stamm.Add(mandant); return list_Mandant_Stamm; }
            }
            else 
            {
                // Bare class name, used in the year-count message and stored on the record as its
                // provider.
                var provider = NameDerKlasse.Split('.').Last();

                List<string> DirectoryFolderIndex = new List<string>();
                // Each exported fiscal year brings one index file. Finding more than one anywhere
                // below the folder means several years were exported together.
                DirectoryFolderIndex = Directory.EnumerateFiles(PathZeitraum, "index_xml*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (DirectoryFolderIndex.Count > 1)
                {
                    // Reports how many years were found, then returns the record with Result false
                    // and no client number, so no other file is read.
                    mandant.Error_AnzahlJahre_Result(DirectoryFolderIndex.Count, provider).ToString();
                    DirectoryFolderIndex.Clear();
                    mandant.Mandantennummer = string.Empty; mandant.Result = false;
                    list_Mandant_Stamm.Add(mandant);
                    return list_Mandant_Stamm;
                }

                List<string> TextFile_Stammdaten_Mandant = new List<string>();
                TextFile_Stammdaten_Mandant = Directory.EnumerateFiles(PathZeitraum, "mandantendaten*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (TextFile_Stammdaten_Mandant.Count > 0)
                {
                    // Client number and year come from the name of the folder two levels above the
                    // client-data file, split at underscores. For a folder named "a_b_c", Jahr
                    // becomes "b" and Mandantennummer "c". With fewer than three parts, both stay
                    // unset.
                    DirectoryInfo dir = new DirectoryInfo(TextFile_Stammdaten_Mandant.First());
                    string[] NameSplit = dir.Parent.Parent.Name.Split(new char[] { '_' });
                    if (NameSplit.Length > 2) { mandant.Jahr = NameSplit[1]; mandant.Mandantennummer = NameSplit[2]; }
                }

                // Only the first line of the client-data file is used; it carries the client
                // fields by position.
                list_lines_Head = TextFile_Stammdaten_Mandant.Count > 0 ? File.ReadLines(TextFile_Stammdaten_Mandant.First(), encoding).ToList() : new List<string> { string.Empty };
                fileinfo = TextFile_Stammdaten_Mandant.Count > 0 ? new FileInfo(TextFile_Stammdaten_Mandant.First()) : null;

                String[] SplitLine;

                // The line is first parsed with quoted fields. TextFieldParser throws on a
                // malformed quoted field; in that case the line is parsed again with quotes
                // treated as ordinary characters.
                try
                {
                    StringReader stringReader = new StringReader(list_lines_Head.FirstOrDefault());
                    using (TextFieldParser parser = new TextFieldParser(stringReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        SplitLine = parser.ReadFields(); parser.Dispose();
                        stringReader.Dispose(); stringReader = null;
                    }
                }
                catch(Exception)
                {
                    StringReader stringReader = new StringReader(list_lines_Head.FirstOrDefault());
                    using (TextFieldParser parser = new TextFieldParser(stringReader))
                    {
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        SplitLine = parser.ReadFields(); parser.Dispose();
                        stringReader.Dispose(); stringReader = null;
                    }
                }

                // Fields are assigned by position inside one try block with an empty catch. A
                // short line therefore stops filling at the first missing index and keeps
                // everything set before it. With only eight fields, for example, Email is set, but
                // the fiscal year and tax data stay empty.
                try
                {
                    // Directory of the client-data file, stored on the record as the path of the
                    // source bookkeeping data.
                    mandant.PathOriginalFibu = fileinfo.DirectoryName;
                    mandant.Provider = NameDerKlasse.Split('.').Last();
                    mandant.Name1 = SplitLine[1];
                    mandant.Name2 = SplitLine[2];
                    mandant.Kurzbezeichnung = SplitLine[1];
                    mandant.Strasse = SplitLine[3];

                    // Postal code and town share field 4, separated by a space. Only an exact
                    // two-part split is used, so a town name containing a space leaves both Plz
                    // and Ort unset.
                    string[] PlzOrt = SplitLine[4].Split(' ');
                    if (PlzOrt.Length == 2)
                    {
                        mandant.Plz = PlzOrt[0];
                        mandant.Ort = PlzOrt[1];
                    }
                    mandant.Telefon1 = SplitLine[5];
                    mandant.Fax = SplitLine[6];
                    mandant.Email = SplitLine[7];

                    // Fiscal-year dates are built only when the year taken from the folder name is
                    // numeric. Field 9 supplies day and month of the start, and the year is
                    // appended to it. The end is always 31 December of that same year.
                    int n_year = 1;
                    if (int.TryParse(mandant.Jahr, out n_year))
                    {
                        mandant.WjBeginn = SplitLine[9] + "." + mandant.Jahr;
                        mandant.WjEnde = "31.12." + mandant.Jahr;
                    }

                    mandant.UstID = SplitLine[10];
                    mandant.SteuerNummer = SplitLine[11];
                }
                catch (Exception){}


                // Scans the ledger-account master for the first line whose description in column 2
                // starts with "bank", "geldtransit" or "kasse", ignoring case. The account number
                // is taken from column 1 of that line. Each search stops at its first hit, so with
                // several bank accounts only the earliest line counts.
                try
                {
                    List<string> kento_files_list_Mandant = new List<string>();
                    List<string> file_lines_Mandant = new List<string>();

                    kento_files_list_Mandant = Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (kento_files_list_Mandant.Count > 0)
                    {
                        int n_pos_Konto = 2;
                        int n_pos_Result = 1;

                        string bank = string.Empty;
                        string kasse = string.Empty;
                        string geldtransit = string.Empty;
                        string diversLiquidität = string.Empty;

                        string gewinnvortrag = string.Empty;
                        string verlustvortrag = string.Empty;

                        file_lines_Mandant = File.ReadAllLines(kento_files_list_Mandant[0], encoding).ToList();

                        for (int i = 0; i < file_lines_Mandant.Count; i++)
                        {
                            string str_Konto = (file_lines_Mandant[i].Split(';').ElementAtOrDefault(n_pos_Konto) ?? string.Empty).Replace("\"", string.Empty);

                            // Convert.ToInt64 drops leading zeros, so "0001200" becomes "1200". A
                            // line with fewer than three fields is passed over. A non-numeric
                            // number throws, and the empty catch then skips SkrParameter and the
                            // length flag for the whole block.
                            if (str_Konto.ToLower().StartsWith("bank")) { bank = file_lines_Mandant[i].Split(';').ElementAt(n_pos_Result).Replace("\"", string.Empty); bank = Convert.ToString(Convert.ToInt64(bank)); break; }
                        }

                        for (int i = 0; i < file_lines_Mandant.Count; i++)
                        {
                            string str_Konto = (file_lines_Mandant[i].Split(';').ElementAtOrDefault(n_pos_Konto) ?? string.Empty).Replace("\"", string.Empty);

                            if (str_Konto.ToLower().StartsWith("geldtransit")) { geldtransit = file_lines_Mandant[i].Split(';').ElementAt(n_pos_Result).Replace("\"", string.Empty); geldtransit = Convert.ToString(Convert.ToInt64(geldtransit)); break; }
                        }

                        for (int i = 0; i < file_lines_Mandant.Count; i++)
                        {
                            string str_Konto = (file_lines_Mandant[i].Split(';').ElementAtOrDefault(n_pos_Konto) ?? string.Empty).Replace("\"", string.Empty);

                            if (str_Konto.ToLower().StartsWith("kasse")) { kasse = file_lines_Mandant[i].Split(';').ElementAt(n_pos_Result).Replace("\"", string.Empty); kasse = Convert.ToString(Convert.ToInt64(kasse)); break; }
                        }

                        // Liquidity and both carry-forward accounts are passed empty; only bank,
                        // transit and cash come from the file.
                        mandant.SkrParameter(mandant, bank, diversLiquidität, geldtransit, kasse, gewinnvortrag, verlustvortrag, string.Empty);
                        mandant.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    kento_files_list_Mandant.Clear();
                    file_lines_Mandant.Clear();

                }catch (Exception) { }


                // Collects the length of every personal account number in the debtor-creditor
                // master, starting at the second line so the header is skipped. Each length goes
                // into the debtor, creditor and general list alike, because this code does not
                // tell debtors and creditors apart.
                try
                {
                    List<string> kento_files_list = new List<string>();
                    List<string> file_lines = new List<string>();

                    kento_files_list = Directory.EnumerateFiles(PathZeitraum, "*debitorenkreditorenstammdaten*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (kento_files_list.Count > 0)
                    {
                        file_lines = File.ReadAllLines(kento_files_list[0], encoding).ToList();

                        list_Kontensache = new List<int>();
                        for (int i = 1; i < file_lines.Count; i++)
                        {
                            if (file_lines[i].Split(';').Length < 2) continue;

                            string str_Konto = file_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                            double n_Konto;
                            // Parsing through double removes leading zeros before the length is
                            // taken, so "010001" counts as five digits, not six.
                            if (double.TryParse(str_Konto, out n_Konto)) { str_Konto = n_Konto.ToString(); }
                            
                            list_Kontensache.Add(str_Konto.Length);

                            list_Kontenlaenge_Debitoren.Add(str_Konto.Length);
                            list_Kontenlaenge_Kreditoren.Add(str_Konto.Length);
                        }
                    }
                } catch (Exception) { }


                // Personen_Laengen derives the lengths from the three lists. Result is checked
                // again afterwards, and when it is false the record leaves without a client
                // number.
                mandant.Personen_Laengen(mandant, list_Kontenlaenge_Debitoren, list_Kontenlaenge_Kreditoren, list_Kontensache);

                if (mandant.Result == false)
                {
                    mandant.Mandantennummer = string.Empty;
                    list_Mandant_Stamm.Add(mandant);
                    return list_Mandant_Stamm;
                }
                else
                {
                    // When a personal-account length was found, all length values are normalised
                    // through Int64, so "05" becomes "5". Otherwise they stay as Personen_Laengen
                    // left them.
                    if (string.IsNullOrEmpty(mandant.LaengePersonenkonten) == false)
                    {
                        mandant.Laenge_Debitoren_Min = Convert.ToString(Convert.ToInt64(mandant.Laenge_Debitoren_Min));
                        mandant.Laenge_Kreditoren_Min = Convert.ToString(Convert.ToInt64(mandant.Laenge_Kreditoren_Min));
                        mandant.Laenge_Debitoren_Max = Convert.ToString(Convert.ToInt64(mandant.Laenge_Debitoren_Max));
                        mandant.Laenge_Kreditoren_Max = Convert.ToString(Convert.ToInt64(mandant.Laenge_Kreditoren_Max));
                        mandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt64(mandant.LaengePersonenkonten));
                        mandant.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    List<string> mandant_files_list = new List<string>();
                    // If a file dtb_mandant2.csv exists anywhere below the folder, it is passed
                    // with the record to MandantenstammGespeichert.
                    mandant_files_list = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                    if (mandant_files_list.Count > 0)
                    {
                        mandant.MandantenstammGespeichert(mandant, mandant_files_list);
                    }
                }
            }
  
            // Every path that reaches this point returns the one record, whatever its Result.
            list_Kontensache.Clear();
            list_Mandant_Stamm.Add(mandant);
            return list_Mandant_Stamm;
        }

        /// <summary>
        /// Datenübernahme
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Drives the import. It finds the four export files below Path_Import, registers the
            // old chart's accounts to skip, and then calls the readers in a fixed order, each only
            // when its file was found and selected.
            FileInfo fileInfo;

            var path_Stamm_Sachkonten = string.Empty;
            var path_Stamm_Personenkonten = string.Empty;
            var path_Buchungen = string.Empty;
            var path_Saldenliste = string.Empty;
 
            // Every .txt file below Path_Import is examined, but any whose directory path contains
            // "excel" is ignored. A file is picked up only when its checkbox in faktoren is set.
            // If several files match the same kind, the last one enumerated wins.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(item);
                string namecheck = fileInfo.Name.ToLower();

                if (fileInfo.Directory.FullName.ToLower().Contains("excel"))
                {
                    
                }
                else
                {
                    if (namecheck.Contains("sachkontenstamm"))
                    {
                        if (faktoren.Chk_Sachkonten == true) { path_Stamm_Sachkonten = fileInfo.FullName; }
                    }
                    else if (namecheck.Contains("debitorenkreditorenstammdaten"))
                    {
                        // One file holds both debtors and creditors, so either checkbox selects
                        // it.
                        if (faktoren.Chk_Debitoren == true || faktoren.Chk_Kreditoren == true)  { path_Stamm_Personenkonten = fileInfo.FullName; }
                    }
                    else if (namecheck.Contains("kontobuchungen"))
                    {
                        if (faktoren.Chk_Buchungen == true) { path_Buchungen = fileInfo.FullName; }
                    }
                    else if (namecheck.Contains("mvz-susaverkehrszahlen"))
                    {
                        if (faktoren.Chk_Saldenlisten == true) { path_Saldenliste  = fileInfo.FullName; }
                    }
                }
            }

            // Scales the skip-account numbers from four digits to the old chart's account length,
            // one factor of ten per extra digit. Example: with length 6 the factor is 100, so
            // account 1234 is registered as "123400". For a length outside 4 to 15 the factor
            // stays 0, and every key computed below becomes "0".
            long n_SkipMultiplikator = 0;
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4) { n_SkipMultiplikator = 1; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5) { n_SkipMultiplikator = 10; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6) { n_SkipMultiplikator = 100; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7) { n_SkipMultiplikator = 1000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8) { n_SkipMultiplikator = 10000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9) { n_SkipMultiplikator = 100000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10) { n_SkipMultiplikator = 1000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11) { n_SkipMultiplikator = 10000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12) { n_SkipMultiplikator = 100000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13) { n_SkipMultiplikator = 1000000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14) { n_SkipMultiplikator = 10000000000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15) { n_SkipMultiplikator = 100000000000; }

            // Registers the AltSv ledger accounts of the old chart, scaled as above, in the skip
            // dictionary with value 0. The ContainsKey guards let equal numbers among them pass
            // without an exception. Buchungen and Salden later drop lines for which
            // SkipKonto_Check reports a skip account.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * n_SkipMultiplikator), 0); }

            // The AltSv debtor and creditor accounts are scaled and registered in the same way.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren   * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren   * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2  * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2  * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren  * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren  * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * n_SkipMultiplikator), 0); }

            // Two fixed account numbers are scaled and registered in the same way as well.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(Convert.ToInt64("9010") * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(Convert.ToInt64("9010") * n_SkipMultiplikator), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(Convert.ToInt64("9020") * n_SkipMultiplikator))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(Convert.ToInt64("9020") * n_SkipMultiplikator), 0); }

            // Personal accounts are read first because reading them adds each collective account
            // to the skip dictionary. That must happen before postings and balances are filtered.
            if (!string.IsNullOrEmpty(path_Stamm_Personenkonten))
            {
                PersonenkontenStamm(path_Stamm_Personenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_Stamm_Sachkonten))
            {
                SachkontenStamm(path_Stamm_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_Buchungen))
            {
                // If faktoren.Abbruch is set once the postings have been read, the import ends and
                // the balance list is not read.
                Buchungen(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (faktoren.Abbruch == true) { return; }
            }

            if (!string.IsNullOrEmpty(path_Saldenliste))
            {
                Salden(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads the debtor-creditor master line by line. Each old number is converted through the
        /// old chart, multiplied by Multiplikator_Personenkonten, and checked to lie between the
        /// first new debtor and the last new creditor number. Address and bank columns are then
        /// copied, and the account is filed as debtor or creditor. Rejected numbers go to the
        /// static hint list, and ErrorResult decides for each failing line whether reading
        /// continues or stops.
        /// </summary>
        private void PersonenkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNr = 0;

            foreach (string[] line in lines)
            {
                lineNr++;
                Personenkonto newPersonenkonto = new Personenkonto();

                try
                {
                    newPersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    newPersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    newPersonenkonto.AltKonto = line[1].Replace("\"", "");

                    double n_Konto;
                    // Parsing through double drops leading zeros, so "0010001" becomes "10001"
                    // before the chart lookup.
                    if (double.TryParse(newPersonenkonto.AltKonto, out n_Konto)) { newPersonenkonto.AltKonto = n_Konto.ToString(); }
                    newPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(newPersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                    double n_konto;
                    // A converted number that is not numeric is skipped. It is also recorded as
                    // rejected, but only when no chart change is active.
                    if (!double.TryParse(newPersonenkonto.KONTO, out n_konto))
                    {
                        if (faktoren.KrWechselAktiv == false) { newPersonenkonto.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(newPersonenkonto); continue; }
                        continue;
                    }
                    else
                    {
                        // The range check below uses the multiplied number. Example: with
                        // multiplier 10, converted 10001 becomes 100010.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            newPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(newPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        double konto;
                        konto = Convert.ToDouble(Convert.ToInt64(newPersonenkonto.KONTO));
                        // Numbers below the first new debtor or above the last new creditor are
                        // out of range. If the message is answered OK, the account is recorded as
                        // a hint and reading moves on. Any other answer stops reading the file and
                        // also skips the sorting at the end.
                        if (konto < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            if (newPersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(newPersonenkonto); continue; } else { return; }
                        }
                        else if (konto > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (newPersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(newPersonenkonto); continue; } else { return; }
                        }
                    }

                    // Columns by position: 2 name (also short name), 3 second name, 4 street, 5
                    // postal code, 6 town, 7 country, 8 customer number, 9 VAT id, 10 collective
                    // account, 13 IBAN, 14 SWIFT.
                    newPersonenkonto.BEZEICHNUNG = line[2].Replace("\"", "").TrimEnd();
                    newPersonenkonto.BEZEICHNUNG2 = line[3].Replace("\"", "").TrimEnd();
                    newPersonenkonto.KURZBEZ = line[2].Replace("\"", "").TrimEnd();
                    newPersonenkonto.STRASSE = line[4].Replace("\"", "").TrimEnd();
                    newPersonenkonto.PLZ = line[5].Replace("\"", "").TrimEnd();
                    newPersonenkonto.ORT = line[6].Replace("\"", "").TrimEnd();
                    // Every "DE" in the country is replaced by "D" for LAND. LandIsoCode keeps the
                    // untrimmed value whenever it has at least two characters.
                    newPersonenkonto.LAND = line[7].Replace("\"", "").TrimEnd().Replace("DE", "D");
                    if (line[7].Replace("\"", "").Length >= 2) { newPersonenkonto.LandIsoCode = line[7].Replace("\"", ""); }
                    newPersonenkonto.KUNDENNUMMER = line[8].Replace("\"", "").TrimEnd();
                    newPersonenkonto.USTID = line[9].Replace("\"", "").TrimEnd();
                    newPersonenkonto.VERDICHTKONTO = line[10].Replace("\"", "").TrimEnd();

                    // The first time a collective account appears, it is added to the skip
                    // dictionary so that postings and balances on it are dropped later. Every
                    // collective account is then converted to the new chart and extended.
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(newPersonenkonto.VERDICHTKONTO))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(newPersonenkonto.VERDICHTKONTO, 0);
                    }

                    newPersonenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(newPersonenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    newPersonenkonto.VerdichtungskontoErweitern(Convert.ToInt64(newPersonenkonto.VERDICHTKONTO), faktoren);

                    newPersonenkonto.IBAN1 = line[13].Replace("\"", "").TrimEnd();
                    newPersonenkonto.SWIFT1 = line[14].Replace("\"", "").TrimEnd();

                    // Debtor or creditor is decided by the new number alone; anything below
                    // Neu_Skr_Von_Kreditoren is a debtor.
                    if (Convert.ToInt64(newPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        newPersonenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(newPersonenkonto);
                    }
                    else
                    {
                        newPersonenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(newPersonenkonto);
                    }
                }
                catch (Exception ex) { if (newPersonenkonto.ErrorResult(ex, lineNr).ToString() == "OK") { continue; } else { return; } }
            }

            lines.Clear();
            // Both lists are sorted numerically by new account, so "9" comes before "10". This
            // sorting runs only when the loop ended without a stop.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the ledger-account master. Each old number is converted through the old chart, and
        /// a subaccount is split off where the converted number contains a dot. The number is then
        /// extended to the new length, and the account, plus its subaccount if one was built, is
        /// appended to the import lists.
        /// </summary>
        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNr = 0;

            foreach (string[] line in lines)
            {
                lineNr++;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.AltKonto = line[1].Replace("\"", "");

                    double n_Konto;
                    // Parsing through double drops leading zeros, so the chart lookup uses the
                    // plain old number.
                    if (double.TryParse(sachkonto.AltKonto, out n_Konto)) { sachkonto.AltKonto = n_Konto.ToString(); }

  
                    sachkonto.BEZEICHNUNG = line[2].Replace("\"", "").TrimEnd();
                    sachkonto.KURZBEZ = line[2].Replace("\"", "").TrimEnd();

                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    // A converted number such as "1200.3" means main account 1200 with subaccount
                    // 3. The description moves to the subaccount, and the main account keeps none.
                    string[] Unterkonto_Temp = sachkonto.KONTO.Split(new char[] { '.' });

                    if (Unterkonto_Temp.Length > 1)
                    {
                        sachkonto.KONTO = Unterkonto_Temp[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Unterkonto_Temp[1], sachkonto.BEZEICHNUNG, Unterkonto_Temp[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    double n_konto;
                    // Only numeric main accounts are extended and kept. Others are skipped, and
                    // they are recorded as rejected when no chart change is active.
                    if (double.TryParse(sachkonto.KONTO, out n_konto))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false) { sachkonto.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto); }
                        continue;
                    }

                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    if (unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto); }
                }
                catch (Exception ex) { if (sachkonto.ErrorResult(ex, lineNr).ToString() == "OK") { continue; } else { return; } }
            }

            lines.Clear();

            // Subaccounts are ordered numerically by main account first and then by subaccount
            // number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = (from k in thirdPartyProvidersImport.ListeStammUnterkonten
                                                               orderby Convert.ToInt64(k.KONTO) ascending, Convert.ToInt64(k.UKTO_KONTONR) ascending
                                                               select k).ToList();
        }

        /// <summary>
        /// Turns each line of the posting export into one posting against Neu_Skr_VerrechnungsKonto
        /// with key "4". The original contra account is kept only in free fields. A line is dropped
        /// when Ermitteln_Konto rejects its account, when its account or contra account is a skip
        /// account, or when its net amount is zero.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo Culture = CultureInfo.CreateSpecificCulture("de-DE");

            List<string[]> lines = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNr = 0;

            foreach (string[] line in lines)
            {
                lineNr++;
                Buchung buchung = new Buchung();
                Unterkonto unterkontoLine = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 3 holds the old account. Ermitteln_Konto converts it, may set
                    // Abgelehnt, and is also given unterkontoLine.
                    buchung.AltKonto = line[3].Replace("\"", "");
                    double n_Konto;
                    if (double.TryParse(buchung.AltKonto, out n_Konto)) { buchung.AltKonto = n_Konto.ToString(); }
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkontoLine).ToString();

                    if (buchung.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }
                    bool ischekSkip = false;

                    // The skip lookup uses the numeric form without leading zeros where it parses,
                    // so "01200" and "1200" hit the same key.
                    if (double.TryParse(buchung.AltKonto, out n_Konto)) { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); }
                    else { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }
                    if (ischekSkip == true) { continue; }

                    // Column 6 is the old contra account. The raw value goes to free field 1 and
                    // its conversion to free field 2, because the posting itself is booked against
                    // the Verrechnungskonto.
                    buchung.AltGegenkonto = line[6].Replace("\"", "");
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(buchung.AltGegenkonto, faktoren.KrWechselAktiv);

                    ischekSkip = false;
                    if (double.TryParse(buchung.AltGegenkonto, out n_Konto)) { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltGegenkonto).ToString()); }
                    else { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltGegenkonto); }
                    if (ischekSkip == true) { continue; }

                    // Column 14 is the fiscal-year period. Period 0 is treated as period 1, and
                    // BuchungsMonat turns the period into the posting date.
                    buchung.WjMonat = Convert.ToInt32(line[14].Replace("\"", string.Empty));
                    if (buchung.WjMonat == 0) { buchung.WjMonat = 1; }

                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    // Calendar month and year are parsed back from the short date string, so both
                    // formatting and parsing use the current culture.
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    // Columns 8 and 9 are the two document numbers and column 5 the document date,
                    // which is checked against the posting date. A document date that does not
                    // parse throws into the catch.
                    buchung.BELEGNR = line[8].Replace("\"", "");
                    buchung.BELEGNR2 = line[9].Replace("\"", "");
                    buchung.BELEGDATUM = line[5].Replace("\"", "");
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BU_FREIESFELD3 = line[19].Replace("\"", string.Empty).TrimEnd();

                    buchung.BUCHUNGSTEXT = line[7].Replace("\"", "");
                    // Cost centres in columns 28 and 30 are mapped through the old chart's
                    // dictionaries when a mapping exists. A value of "0" after mapping means no
                    // cost centre, and the contra-side cost centres copy the results.
                    buchung.KOST1 = line[28].Replace("\"", "");
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1)) { buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1]; }
                    if (buchung.KOST1 == "0") { buchung.KOST1 = string.Empty; }

                    buchung.KOST2 = line[30].Replace("\"", "");
                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2)) { buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2]; }
                    if (buchung.KOST2 == "0") { buchung.KOST2 = string.Empty; }

                    buchung.GKOST1 = buchung.KOST1;
                    buchung.GKOST2 = buchung.KOST2;

                    // Columns 11 and 12 are debit and credit, parsed with the German culture. The
                    // signed amount is debit minus credit rounded to cents; for example, 0 debit
                    // and 250.5 credit gives -250.5. A net of 0 drops the line.
                    buchung.BetragSoll = Convert.ToDouble(line[11].Replace("\"", ""), Culture);
                    buchung.BetragHaben = Convert.ToDouble(line[12].Replace("\"", ""), Culture);

                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    if (buchung.BETRAG == 0) { continue; }

                    buchung.BUCHUNGSSL = "4";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex) { if (buchung.ErrorResult(ex, lineNr).ToString() == "OK") { continue; } else { return; } }
            }
            lines.Clear();
        }

        /// <summary>
        /// Reads the balance list. Each account line yields an opening balance, an annual movement
        /// and a closing balance, and is filed as a ledger, debtor or creditor balance. When the
        /// opening balance is not zero and Aufbereitung_Buchungssatz is 0, the line also yields an
        /// opening posting dated at the start of the fiscal year.
        /// </summary>
        private void Salden(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo Culture = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> lines = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNr = 0;

            foreach (string[] line in lines)
            {
                lineNr++;
                Sachkonto sachkonto = new Sachkonto();
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Balances are dated at fiscal-year end and carry the Verrechnungskonto as
                    // their contra account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.AltKonto = line[1].Replace("\"", "").TrimStart();
                    double n_Konto;
                    if (double.TryParse(saldo.AltKonto, out n_Konto)) { saldo.AltKonto = n_Konto.ToString(); }

                    // Convert.ToInt64 makes a non-numeric old account throw into the catch. A
                    // subaccount part after a dot in the converted number is cut off, so each
                    // balance stays on its main account.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    string[] Unterkonto_Temp = saldo.KONTO.Split(new char[] { '.' });

                    if (Unterkonto_Temp.Length > 1)
                    {
                        saldo.KONTO = Unterkonto_Temp[0];
                    }

                    bool ischekSkip = false;
                    if (double.TryParse(saldo.AltKonto, out n_Konto)) { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString()); }
                    else { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); }
                    if (ischekSkip == true) { continue; }

                    saldo.BEZEICHNUNG = line[2].Replace("\"", "").TrimStart();

                    // Columns 4 and 5 are opening debit and credit, and columns 6 and 7 the annual
                    // movement. Example: opening 500 and 0 with movement 200 and 50 give EbSaldo
                    // 500, JahrBewegung 150 and EndSaldo 650.
                    saldo.EbSoll = Convert.ToDouble(line[4].Replace("\"", ""), Culture);
                    saldo.EbHaben = Convert.ToDouble(line[5].Replace("\"", ""), Culture);
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    saldo.JvkzSoll = Convert.ToDouble(line[6].Replace("\"", ""), Culture);
                    saldo.JvkZHaben = Convert.ToDouble(line[7].Replace("\"", ""), Culture);
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);


                    // SaldoLetzterMonat is given the movement debit and credit together with
                    // faktoren.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    // The class is found by scaling the old number with Multiplikator_Sachkonten
                    // and comparing it with the new ranges. With multiplier 10, old 1200 gives
                    // 12000: a ledger balance if below Neu_Skr_Von_Debitoren, a debtor balance if
                    // below Neu_Skr_Von_Kreditoren, and a creditor balance otherwise.
                    if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }

                    // The opening posting uses the new account, document number "SV", key "7" and
                    // EbSaldo as amount. Its contra account is the Sv account of the account's
                    // class, which here is judged by the new number rather than the scaled old
                    // one.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        ischekSkip = false;
                        // A skip hit here suppresses only the opening posting; the balance itself
                        // was already added above.
                        if (double.TryParse(buchung.AltKonto, out n_Konto)) { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); }
                        else { ischekSkip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); }
                        if (ischekSkip == true) { continue; }

                        buchung.BELEGNR = "SV";

                        if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Debitoren) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }
                        else if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); }
                        else { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); }

                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BETRAG = saldo.EbSaldo;

                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                }
                catch (Exception ex) { if (saldo.ErrorResult(ex, lineNr).ToString() == "OK") { continue; } else { return; } }
            }

            lines.Clear();

            // All three balance lists are sorted numerically by new account. A stop from
            // ErrorResult returns before this sorting happens.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
    }
}
