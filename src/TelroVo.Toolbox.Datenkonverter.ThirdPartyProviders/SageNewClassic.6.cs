/*
 * Recognises a Sage export by the names of its files, reports fixed values for the converter's
 * options, and builds one client record (Mandantenstamm) from an export folder.
 * MandantenstammAusWirtschaftsjahr drives the work. It first checks the folder, either manually
 * through Analyse or automatically through AufteilungWirtschaftsJahre, which may split several
 * years into separate folders and then stop the run. For a single-year folder it fills that same
 * record step by step from index.xml, the first *_sachkonten.csv, mandantfeldformate.csv and
 * dtb_mandant2.csv, with SucheKontonummer and SetzeWirtschaftsjahr as helpers; most of these steps
 * swallow their own exceptions, so a missing or malformed file leaves fields empty instead of
 * ending the run. GetBuchungen parses booking rows once and keeps them in listeBuchungen for later
 * calls.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using System.Xml;

    using TelroVo.Toolbox.Common.Ausgabe;
    using TelroVo.Toolbox.Common.Parameter;

    using FileSystem = Microsoft.VisualBasic.FileIO.FileSystem;

    internal partial class SageNewClassic : IThirdPartyProvider
    {
        #region Properties

        /// <summary>
        /// Fixed label for the preparation type; it does not depend on any state of the instance.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling_Verwaltung and Steuerschluessel_Verwaltung both report false regardless of
        /// any setting.
        /// </summary>
        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Each chk_ pair fixes one option's enabled state and checked value: Anlagenbuchhaltung is
        /// unchecked and disabled, Mandant is checked but disabled, and every other chk_ pair is
        /// checked and enabled.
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

        public bool chk_OpListen_Enabled => true;

        public bool chk_OpListen_Checked => true;

        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        public bool chk_SaldenListen_Enabled => true;

        public bool chk_SaldenListen_Checked => true;

        /// <summary>
        /// Dokumente_Aufbereiten, FreieFelder and skipKonten_Standard are all switched off.
        /// </summary>
        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;

        public bool skipKonten_Standard => false;

        /// <summary>
        /// Prefixes are enabled with only the Voranstellen option available and unchecked; Ersetzen
        /// is neither enabled nor checked.
        /// </summary>
        public bool Praefix_Freischalten => true;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => true;

        /// <summary>
        /// Prefix digits offered for personal accounts: 1 for Debitoren, 7 for Kreditoren.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 1;

        public int Praefix_Txt_Kreditoren_Value => 7;

        /// <summary>
        /// Within this class, callers use only the text after the last dot of this value, as the
        /// provider stored in the record and as the name passed to error reports.
        /// </summary>
        public string NameDerKlasse => this.ToString();

        #endregion

        #region Public Methods and Operators

        /// <summary>
        /// Returns true only when all five required exports occur among the given paths; an empty
        /// sequence gives false. Four names are matched as substrings of the lowercased file name,
        /// so a prefixed name such as ABC_Buchungsjournal.csv counts, while index.xml must be the
        /// whole file name, in any case. The underscore in _sachkonten.csv means a bare
        /// Sachkonten.csv does not match.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string mandantFeldformate = "mandantfeldformate.csv";
            string buchungsjournal = "buchungsjournal.csv";
            string sachkonten = "_sachkonten.csv";
            string periodenumsaetze = "periodenumsaetzesachkonten.csv";
            string index = "index.xml";
            bool mandantFeldformateGefunden = false;
            bool buchungsjournalGefunden = false;
            bool sachkontenGefunden = false;
            bool periodenumsaetzeGefunden = false;
            bool indexGefunden = false;
            foreach (string fremdanbieterInfo in FremdanbieterInfos)
            {
                // Only the file-name part of each path is tested, so folder names never count
                // towards a match.
                var fileInfo = new FileInfo(fremdanbieterInfo);
                if (fileInfo.Name.ToLower().Contains(mandantFeldformate))
                {
                    mandantFeldformateGefunden = true;
                }

                if (fileInfo.Name.ToLower().Contains(buchungsjournal))
                {
                    buchungsjournalGefunden = true;
                }
                if (fileInfo.Name.ToLower().Contains(sachkonten))
                {
                    sachkontenGefunden = true;
                }

                if (fileInfo.Name.ToLower().Contains(periodenumsaetze))
                {
                    periodenumsaetzeGefunden = true;
                }
                if (fileInfo.Name.ToLower().Equals(index))
                {
                    indexGefunden = true;
                }
            }

            return mandantFeldformateGefunden & buchungsjournalGefunden & sachkontenGefunden & periodenumsaetzeGefunden & indexGefunden;
        }

        /// <summary>
        /// Display names this provider answers to; SetControls compares against exactly these
        /// strings.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return
                new List<string> { "Sage - Classic Line", "Sage - New Classic" };
        }

        /// <summary>
        /// Returns true when ProviderName equals one of the embedded names exactly, with case and
        /// spacing significant; null or any other text gives false. Nothing else is changed by this
        /// method.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool gefunden = false;
            foreach (string provider in this.EmbeddedProvider())
            {
                bool abweichend = provider != ProviderName;
                if (!abweichend)
                {
                    gefunden = true;
                    break;
                }
            }
            return gefunden;
        }

        //MANDANTENSTAMM FREMDANBIETERINFOS AUS ANALYSE AUSLESEN!

        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(
            string ProviderName,
            string PathZeitraum,
            string ErkennungArt,
            Faktoren faktoren)
        {
            // One record is created here and filled by every later step; each return path adds
            // exactly this one record, so callers always receive a single-element list.
            var analyse = new Analyse();
            FileInfo fileInfo;
            var mandantenstamm_List = new List<Mandantenstamm>();
            var mandantenstamm = new Mandantenstamm();

            // Only the exact lowercase text manuell selects the manual check by Analyse; any other
            // value, including null, runs the automatic check. That path sets Result to true
            // first, because AufteilungWirtschaftsJahre only ever sets it to false, after
            // splitting years or finding several journal folders.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
                this.AufteilungWirtschaftsJahre(PathZeitraum, mandantenstamm);
            }

            if (!mandantenstamm.Result)
            {
                // A failed check is turned into a result text by Analyse.ErrorResult. Only the
                // text OK leads to an early return with an empty client number; any other text
                // falls through to the end, so the record is returned with Result still false and
                // whatever fields the check set.
                string resultTest1 = analyse.ErrorResult(ProviderName).ToString();

                if (resultTest1 == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm_List.Add(mandantenstamm);
                    return mandantenstamm_List;
                }
            }
            else
            {
                // wenn der Ordner in Jahre aufgeteilt wurde
                if (analyse.MehrereJahreGefunden)
                {
                    // The folder list message appears only when exactly one directory was counted;
                    // whenever several years were found, the record is returned with an empty
                    // number and Result false, before any export file is read.
                    if (analyse.AnzahlDirectorys.Count == 1)
                    {
                        string neuePfade = string.Empty;
                        foreach (string tmp in analyse.ListNeuesVerzeichnis)
                        {
                            // Each new folder goes on its own line with Windows line endings, for
                            // display in the message box.
                            neuePfade += tmp + "\r\n";
                        }

                        MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + neuePfade
                                        +
                                        "\r\n\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.",
                                        ProviderName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information);
                    }

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstamm_List.Add(mandantenstamm);
                    return mandantenstamm_List;
                }

                var fileliste = new List<string>();

                // Counts mandantfeldformate.csv exports in the folder and all subfolders; the
                // leading * also accepts prefixed names. More than one such file is treated as
                // several years or clients in one selection.
                fileliste = Directory.EnumerateFiles(
                    PathZeitraum,
                    "*" + "mandantfeldformate.csv".ToLower(),
                    SearchOption.AllDirectories).ToList();

                if (fileliste.Count > 1)
                {
                    // The count and the short provider name go to Error_AnzahlJahre_Result, and
                    // the record is returned without a number and with Result false, before any
                    // export file is parsed.
                    string result = mandantenstamm.Error_AnzahlJahre_Result(
                        fileliste.Count,
                        NameDerKlasse.Split('.').Last()).ToString();
                    fileliste.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    mandantenstamm_List.Add(mandantenstamm);
                    return mandantenstamm_List;
                }

                // MANDANTENSTAMM FREMDANBIETERINFOS AUS INDEX.XML AUSLESEN!
                try
                {
                    // Every index.xml under the folder is read into the same record, so with
                    // several files or several DataSupplier entries the last readable entry
                    // determines the result. Setting XmlResolver to null keeps Load from fetching
                    // external DTDs or entities.
                    foreach (string indexDatei in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        fileInfo = new FileInfo(indexDatei);
                        var listeDataSupplier = new List<string>();
                        var xmlDocument = new XmlDocument();
                        xmlDocument.XmlResolver = null;
                        xmlDocument.Load(fileInfo.FullName);
                        XmlNodeList xmlNodeListDataSupplier = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < xmlNodeListDataSupplier.Count; i++)
                        {
                            // Removing every slash turns closing tags into copies of the opening
                            // tags, so the split below can use only opening tags as separators;
                            // slashes inside the values are lost as well.
                            listeDataSupplier.Add(xmlNodeListDataSupplier[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < listeDataSupplier.Count; i++)
                        {
                            string[] trenner = { "<Name>", "<Location>", "<Comment>" };
                            // Worked example: <Name>(123)Beispiel &amp;
                            // Co</Name><Location>Ort</Location><Comment>x</Comment> becomes, after
                            // slash removal and splitting, the pieces empty, (123)Beispiel &amp;
                            // Co, empty, Ort, empty, x, empty, so index 1 is the name and index 3
                            // the location. A fragment without these tags makes the indexing throw
                            // outside the inner try, which ends the whole index.xml step through
                            // the outer catch.
                            string[] teile = listeDataSupplier[i].Split(trenner, StringSplitOptions.None);
                            string name = teile[1].Replace("&amp;", "und");
                            string ort = teile[3];
                            // The client number is the text before the first closing parenthesis:
                            // (123)Beispiel und Co gives splitName[0] = (123), which becomes 123.
                            // Parsing through Int64 drops leading zeros, so (007) gives 7.
                            string[] splitName = teile[1].Replace("&amp;", "und").Split(')');

                            try
                            {
                                mandantenstamm.Mandantennummer = Convert.ToString(Convert.ToInt64(splitName[0].Replace("(", string.Empty)));
                                // Name1 is the full name with the parentheses and every digit
                                // removed, so (123)Beispiel und Co becomes Beispiel und Co; digits
                                // that belong to the name itself are removed too.
                                mandantenstamm.Name1 = name.Replace("(", string.Empty).Replace(")", string.Empty);
                                foreach (char ziffer in "0123456789")
                                {
                                    mandantenstamm.Name1 = mandantenstamm.Name1.Replace(ziffer.ToString(), string.Empty);
                                }

                                mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                                mandantenstamm.Ort = ort;
                                mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                                mandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
                            }
                            catch (Exception)
                            {
                                // A number that does not parse clears these four text fields but
                                // leaves PathOriginalFibu and Provider from an earlier entry
                                // untouched.
                                mandantenstamm.Mandantennummer = string.Empty;
                                mandantenstamm.Name1 = string.Empty;
                                mandantenstamm.Kurzbezeichnung = string.Empty;
                                mandantenstamm.Ort = string.Empty;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }

                // MANDANTENSTAMM FREMDANBIETERINFOS AUS SACHKONTEN AUSLESEN, um SKR zu ermitteln!
                try
                {
                    // The SKR value is derived from the chart of accounts. Only the first
                    // *_sachkonten.csv found is read, and any exception in this block, such as an
                    // unparsable account number, leaves SKR and SkrArt as they were.
                    List<string> sachkontenDateien = Directory.EnumerateFiles(
                        PathZeitraum,
                        "*_sachkonten.csv",
                        SearchOption.AllDirectories).ToList();

                    if (sachkontenDateien.Count > 0)
                    {
                        List<string> sachkontenZeilen = File.ReadAllLines(sachkontenDateien[0], this.encoding).ToList();

                        // Each lookup yields the number of the first account whose label starts
                        // with the given text, or an empty string. The prefixes are loose: post
                        // also matches a label such as Postgebühren if that row comes first.
                        string forderungenLuL = SucheKontonummer(sachkontenZeilen, "forderungen lul");
                        string kasse = SucheKontonummer(sachkontenZeilen, "kasse");
                        SucheKontonummer(sachkontenZeilen, "körperschaftsteuer");
                        string post = SucheKontonummer(sachkontenZeilen, "post");
                        string edv = SucheKontonummer(sachkontenZeilen, "edv");
                        SucheKontonummer(sachkontenZeilen, "saldenvorträge sachkonten");
                        string verbLuL = SucheKontonummer(sachkontenZeilen, "verb. lul");

                        // The four checks run in turn, and each applies only while SKR is still
                        // empty, so the first account that gives a clear answer wins. They are
                        // substring tests: a Kasse number of 1000 gives 3 and 1600 gives 4, but
                        // 11000 would also count as 1000. An empty lookup result contains none of
                        // the numbers and passes the decision on.
                        if (string.IsNullOrEmpty(mandantenstamm.SKR))
                        {
                            if (kasse.Contains("1000"))
                            {
                                mandantenstamm.SKR = "3";
                            }
                            else if (kasse.Contains("1600"))
                            {
                                mandantenstamm.SKR = "4";
                            }
                        }

                        if (string.IsNullOrEmpty(mandantenstamm.SKR))
                        {
                            if (post.Contains("1100"))
                            {
                                mandantenstamm.SKR = "3";
                            }
                            else if (post.Contains("1700"))
                            {
                                mandantenstamm.SKR = "4";
                            }
                        }

                        if (string.IsNullOrEmpty(mandantenstamm.SKR))
                        {
                            // The short values 27 and 135 are matched anywhere in the number, so
                            // 270 or 1350 match as well.
                            if (edv.Contains("27"))
                            {
                                mandantenstamm.SKR = "3";
                            }
                            else if (edv.Contains("135"))
                            {
                                mandantenstamm.SKR = "4";
                            }
                        }

                        if (string.IsNullOrEmpty(mandantenstamm.SKR))
                        {
                            if (verbLuL.Contains("1600"))
                            {
                                mandantenstamm.SKR = "3";
                            }
                            else if (verbLuL.Contains("3300"))
                            {
                                mandantenstamm.SKR = "4";
                            }
                        }

                        // This pair check runs last and without the empty-SKR guard, so it
                        // overrides any earlier choice: Forderungen 1100 with Verbindlichkeiten
                        // 3000 give 45, and 650 with 1340 give 49. Both numbers must have been
                        // found.
                        if (!string.IsNullOrEmpty(forderungenLuL) & !string.IsNullOrEmpty(verbLuL))
                        {
                            if (forderungenLuL.Contains("1100") & verbLuL.Contains("3000"))
                            {
                                mandantenstamm.SKR = "45";
                            }
                            else if (forderungenLuL.Contains("650") & verbLuL.Contains("1340"))
                            {
                                mandantenstamm.SKR = "49";
                            }
                        }

                        // SkrArt is marked as ermittelt whenever a chart file was read, even when
                        // none of the checks set SKR.
                        mandantenstamm.SkrArt = "ermittelt";
                    }
                }
                catch (Exception)
                {
                }

                // MANDANTENSTAMM FREMDANBIETERINFOS AUS MANDANTFELDFORMATE.CSV, um Laenge_Sachkonten und Jahr auslesen!
                try
                {
                    // Only the second line of the first mandantfeldformate.csv is used; a file
                    // with only a header line leaves the length and year fields untouched.
                    List<string> feldformatDateien = Directory.EnumerateFiles(
                        PathZeitraum,
                        "*mandantfeldformate.csv",
                        SearchOption.AllDirectories).ToList();

                    if (feldformatDateien.Count > 0)
                    {
                        List<string> feldformatZeilen = File.ReadAllLines(feldformatDateien[0], this.encoding).ToList();

                        if (feldformatZeilen.Count > 1)
                        {
                            try
                            {
                                // Column 8 of that line, quotes removed, is the Sachkonten length;
                                // parsing through Int32 normalises it, so 04 gives 4, and a
                                // non-number clears both lengths through the catch.
                                mandantenstamm.LaengeSachkonten = Convert.ToString(Convert.ToInt32(feldformatZeilen[1].Split(';')[8].Replace("\"", string.Empty)));
                                if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                                {
                                    // Personal accounts are taken to be one digit longer: a
                                    // Sachkonten length of 4 gives 5.
                                    mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                                    mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                                }
                            }
                            catch (Exception)
                            {
                                mandantenstamm.LaengeSachkonten = string.Empty;
                                mandantenstamm.LaengePersonenkonten = string.Empty;
                            }

                            try
                            {
                                // Column 12 gives the year as text, unchecked, and
                                // SetzeWirtschaftsjahr derives a calendar fiscal year from it.
                                // Only an exception here, such as a line with fewer than 13
                                // columns, switches to *_mandantbuchungsjahre.csv, whose second
                                // line, column 1, supplies the year instead.
                                mandantenstamm.Jahr = feldformatZeilen[1].Split(';')[12].Replace("\"", string.Empty);
                                SetzeWirtschaftsjahr(mandantenstamm, feldformatDateien[0]);
                            }
                            catch (Exception)
                            {
                                List<string> buchungsjahreDateien = Directory.EnumerateFiles(
                                    PathZeitraum,
                                    "*_mandantbuchungsjahre.csv",
                                    SearchOption.AllDirectories).ToList();

                                if (buchungsjahreDateien.Count > 0)
                                {
                                    List<string> buchungsjahreZeilen = File.ReadAllLines(buchungsjahreDateien[0], this.encoding).ToList();

                                    if (buchungsjahreZeilen.Count > 1)
                                    {
                                        try
                                        {
                                            // Any failure in this fallback is ignored, leaving the
                                            // year fields as they were.
                                            mandantenstamm.Jahr = buchungsjahreZeilen[1].Split(';')[1].Replace("\"", string.Empty);
                                            SetzeWirtschaftsjahr(mandantenstamm, buchungsjahreDateien[0]);
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }

                // MANDANTENSTAMM FREMDANBIETERINFOS AUS MANDANT2.CSV AUSLESEN!
                List<string> mandant2Dateien = Directory.EnumerateFiles(
                    PathZeitraum,
                    "dtb_mandant2.csv",
                    SearchOption.AllDirectories).ToList();

                // dtb_mandant2.csv must match this exact file name. Unlike the steps above, this
                // step sits outside any try block, so an exception from the search or from
                // MandantenstammGespeichert reaches the caller.
                if (mandant2Dateien.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandant2Dateien);
                }
            }

            // Both the fall-through after a non-OK error result and the completed read end here
            // with the single shared record.
            mandantenstamm_List.Add(mandantenstamm);
            return mandantenstamm_List;
        }

        /// <summary>
        /// Parses the file once, with a semicolon as the separator, and caches the rows in
        /// listeBuchungen; later calls return the cached list and ignore their argument, so passing
        /// a different path on a later call still returns the first file's rows.
        /// </summary>
        private List<string[]> GetBuchungen(string pathVerdichtungskonten)
        {
            if (this.listeBuchungen == null)
            {
                this.listeBuchungen = Faktoren.PrepareData(pathVerdichtungskonten, new[] { ";" }, this.encoding);
            }

            return this.listeBuchungen;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Row 0 is skipped as the header. Column 1, with quotes removed and lowercased, must start
        /// with the given text, which is why callers pass lowercase labels. Column 0 loses its
        /// quotes and every letter S and is parsed as Int64, so S01000 gives 1000. The first
        /// matching row wins, and no match gives an empty string. A row with fewer than two columns
        /// or a non-numeric number throws, and the caller's catch absorbs that.
        /// </summary>
        private static string SucheKontonummer(List<string> zeilen, string bezeichnungsanfang)
        {
            for (int i = 1; i < zeilen.Count; i++)
            {
                string[] spalten = zeilen[i].Split(';');
                if (spalten[1].Replace("\"", string.Empty).ToLower().StartsWith(bezeichnungsanfang))
                {
                    return Convert.ToString(Convert.ToInt64(spalten[0].Replace("\"", string.Empty).Replace("S", string.Empty)));
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Assumes the fiscal year is the calendar year: Jahr X gives WjBeginn 01.01.X and WjEnde
        /// 31.12.X, each built as day.month.year. It also points PathOriginalFibu at the folder of
        /// the file the year came from, replacing a path set from index.xml.
        /// </summary>
        private static void SetzeWirtschaftsjahr(Mandantenstamm mandantenstamm, string datei)
        {
            mandantenstamm.WjBeginnJahr = mandantenstamm.Jahr;
            mandantenstamm.WjBeginnMonat = "01";
            mandantenstamm.WjBeginnTag = "01";
            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
            mandantenstamm.WjEndeJahr = mandantenstamm.Jahr;
            mandantenstamm.WjEndeMonat = "12";
            mandantenstamm.WjEndeTag = "31";
            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
            var fileInfo = new FileInfo(datei);
            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
        }

        /// <summary>
        /// Decides whether the folder holds several years of journal data. Paths containing DLS,
        /// AFA, ANLAG or Disk0001 (case-sensitive) are passed over. The first other file starts one
        /// scan, and each branch then leaves the loop by break, so the scan runs at most once and
        /// does not use that file. If every file is passed over, no scan runs and Result stays
        /// unchanged.
        /// </summary>
        private void AufteilungWirtschaftsJahre(string PathZeitraum, Mandantenstamm mandantenstamm)
        {
            var myByteList = new List<string>();

            List<string> allFiles = Directory.EnumerateFiles(PathZeitraum, "*.*", SearchOption.AllDirectories)
                .ToList();
            var mandantInfos = new Dictionary<string, string>();

            FileInfo fileInfo;
            var detailFiles = new List<FileInfo>();
            var detailListTmp = new List<FileInfo>();
            var paths = new List<FileInfo>();
            mandantInfos.Clear();
            paths.Clear();
            foreach (string file in allFiles)
            {
                fileInfo = new FileInfo(file);

                if (fileInfo.FullName.Contains("DLS")
                    || fileInfo.FullName.Contains("AFA") ||
                    (fileInfo.FullName.Contains("ANLAG") || fileInfo.FullName.Contains("Disk0001")))
                {
                    continue;
                }

                detailFiles.Add(fileInfo);

                // Collects every CSV whose full path contains Buchungsjournal.csv (case-sensitive)
                // into paths, and records each distinct containing folder once in mandantInfos;
                // paths counts journals, mandantInfos counts folders.
                foreach (string file1 in FileSystem.GetFiles(PathZeitraum, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, new[] { "*.csv" }))
                {
                    fileInfo = new FileInfo(file1);

                    if (fileInfo.FullName.Contains("Buchungsjournal.csv"))
                    {
                        paths.Add(fileInfo);
                        if (!mandantInfos.ContainsKey(fileInfo.DirectoryName))
                        {
                            mandantInfos.Add(fileInfo.DirectoryName, fileInfo.FullName);
                        }
                    }
                }

                // Several journals in one folder lead to the offer of a split by year. Several
                // journals across several folders are refused below, and a single journal passes
                // with Result unchanged.
                if (paths.Count > 1 & mandantInfos.Count == 1)
                {
                    DialogResult dr = MessageBox.Show(
                        "Es wurden " + paths.Count + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?" + "\r\n\r\n" + "OK = Jahre werden aufgeteilt" + "\r\n\r\n" + "Abbruch = Abbruch der Konvertierung", "SAGE",
                        MessageBoxButtons.OKCancel,
                        MessageBoxIcon.Exclamation);

                    switch (dr)
                    {
                        // On OK each journal gets a folder named after its year, the part of its
                        // file name before the first underscore, created beside the folder that
                        // holds the journal: X_Buchungsjournal.csv in ...\Export leads to ...\X
                        // next to Export.
                        case DialogResult.OK:
                            {
                                myByteList.Clear();
                                FileInfo _FileInfo;
                                for (int i = 0; i <= paths.Count - 1; i++)
                                {
                                    _FileInfo = new FileInfo(paths[i].ToString());
                                    string _path = _FileInfo.DirectoryName;
                                    string dr1 = _FileInfo.Directory.Parent.FullName;

                                    string _jahr = _FileInfo.Name.Split('_')[0];
                                    string pathNeu = dr1 + @"\" + _jahr;

                                    myByteList.Add(pathNeu);
                                    // An existing year folder is reused; CopyFile is called with
                                    // overwrite set, so files already there are replaced.
                                    if (!Directory.Exists(pathNeu))
                                    {
                                        Directory.CreateDirectory(pathNeu);
                                    }

                                    detailListTmp.Clear();
                                    // Only the top level of the journal's folder is scanned, not
                                    // its subfolders.
                                    foreach (
                                        string files in
                                            FileSystem.GetFiles(_path, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.*"))
                                    {
                                        _FileInfo = new FileInfo(files);
                                        // Copies the files whose name contains the year, plus
                                        // the year-independent files that every year folder needs
                                        // again.
                                        if (_FileInfo.Name.Contains(_jahr)
                                            || _FileInfo.FullName.ToLower().Contains("index.xml")
                                            || _FileInfo.FullName.ToLower().Contains("kunden.csv")
                                            || _FileInfo.FullName.ToLower().Contains("lieferanten.csv")
                                            || _FileInfo.FullName.ToLower().Contains("bankverbindungen.csv"))
                                        {
                                            detailListTmp.Add(_FileInfo);
                                        }
                                    }

                                    for (int j = 0; j <= detailListTmp.Count - 1; j++)
                                    {
                                        _FileInfo = new FileInfo(detailListTmp[j].ToString());

                                        string fileNew = _FileInfo.Name;

                                        // Copy failures are shown one by one and do not stop the
                                        // remaining copies.
                                        try
                                        {
                                            FileSystem.CopyFile(
                                                detailListTmp[j].ToString(),
                                                Path.Combine(pathNeu, fileNew),
                                                true);
                                        }
                                        catch (Exception ex)
                                        {
                                            MessageBox.Show(ex.Message);
                                        }
                                    }
                                }
                            }

                            // After a split, Result is false, so the caller takes its failed-check
                            // path instead of reading the folder. Cancel leaves Result as the
                            // caller set it, so the run continues on the unsplit folder.
                            mandantenstamm.Result = false;

                            break;

                        case DialogResult.Cancel:
                            break;
                    }

                    break;
                }

                // Journals in more than one folder are treated as a selection that spans several
                // clients or years and are refused with Result false.
                if ((paths.Count > 1 && mandantInfos.Count > 1))
                {
                    MessageBox.Show(
                           "Sie haben mehr als einen Mandanten oder mehr als ein Jahr ausgewählt." + "\r\n" +
                           "Bitte die Auswahl des Ordners prüfen und nur einzelne Jahre auswählen. Vielen Dank.",
                           "SAGE",
                           MessageBoxButtons.OK,
                           MessageBoxIcon.Information);

                    mandantenstamm.Result = false;
                    break;
                }

                break;
            }
        }

        #endregion

        #region Fields

        /// <summary>
        /// The list buchungen.
        /// </summary>
        private List<string[]> listeBuchungen;

        #endregion
    }
}
