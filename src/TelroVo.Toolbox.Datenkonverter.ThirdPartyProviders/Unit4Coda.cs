/*
 * Implements the provider contract for a third-party finance export made of an index.xml and a
 * semicolon-delimited data file. CanConvert and SetControls let the host pick this provider,
 * MandantenstammAusWirtschaftsjahr builds the client record from the DataSupplier block of the
 * index.xml, and DatenEinlesen drives the conversion. DatenEinlesen must call DatenfelderErmitteln
 * first, because both readers find every column by name through
 * thirdPartyProvidersImport.Dict_Buchungen. Verdichtungskonten then refills
 * kontenrahmen_Alt.dictSkipkonten before Buchungssaetze checks each account through
 * kontenrahmen_Alt.SkipKonto_Check. Both readers share the encoding property and the same
 * line-splitting and error-handling scheme.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{


    /// <summary>
    /// The fixed property values below tell the host which import areas and options apply.
    /// Postings, financial accounting and general-ledger accounts report both Enabled and Checked
    /// as true. The client flag is Checked but not Enabled, and all prefix options are off with
    /// zero values.
    /// </summary>
    class Unit4Coda : IThirdPartyProvider
    {
        #region Eigenschaften

        // Eigenschaften
        public string Aufbereitungsart => "Verrechnungskonto";
        public bool Automatically { get; set; } = false;
        public bool cbx_Aufbereitung_Enabled { get; set; } = false;
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;


        // chk_
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => false;
        public bool chk_Debitoren_Checked => false;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => false;
        public bool chk_Kreditoren_Checked => false;
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;

        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => false;

        // Fremdanbieter
        public bool skipKonten_Standard => false;

        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        #endregion Eigenschaften


        /// <summary>
        /// Object.ToString is not overridden here, so this yields the full type name
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Unit4Coda; callers take
        /// Split('.').Last() to get Unit4Coda as the provider name.
        /// </summary>
        public string NameDerKlasse => this.ToString();


        // ö Prüfe ob alle angeforderten Dateien vorhanden sind, damit der Fremdanbieter Unit4CODA verwendet werden kann.
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Only the file names are compared, lower-cased, so the folder and the letter case do
            // not matter. Both names must occur somewhere in the list, in any order, and an empty
            // list gives false.
            var sExportGdpdu = "index.xml";
            var sExport = "unit4coda.txt";
            bool bExportGdpdu = false;
            bool bExport = false;

            foreach (string Info in FremdanbieterInfos)
            {
                FileInfo fileInfo = new FileInfo(Info);
                if (fileInfo.Name.ToLower().Equals(sExportGdpdu))
                {
                    bExportGdpdu = true;
                }
                if (fileInfo.Name.ToLower().Equals(sExport))
                {
                    bExport = true;
                }
            }

            // The single & evaluates both flags; the result is true only when index.xml and the
            // data file were both seen.
            return bExportGdpdu & bExport ? true : false;
        }


        public List<string> EmbeddedProvider()
        {
            // This single name is what SetControls matches, and it equals the last segment of
            // NameDerKlasse.
            return new List<string>() { "Unit4Coda" };
        }

        // control Einstellungen
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            var x = this.EmbeddedProvider();

            foreach (var _provider in this.EmbeddedProvider())
            {
                // String == is ordinal and case-sensitive, so only the exact string Unit4Coda
                // enables this provider's controls.
                if (_provider == ProviderName)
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
            List<Mandantenstamm> lMandantenstamm = new List<Mandantenstamm>();
            // This first instance is what the manual check fills and what is returned on the early
            // error exits or when no data file is found; once the folder loop runs, it is
            // replaced.
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // ö Implementation eines Extra-Schrittes
            //   zur Prüfung der Fremdanbieter Struktur
            if (ErkennungArt == "manuell")
            {
                // The check's verdict is read back from mandantenstamm.Result in the next step;
                // automatic recognition skips the check and assumes success.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // ö Prüfung ob die Kriterien für den Fremdanbieter Import erfüllt sind.
            if (!mandantenstamm.Result)
            {
                // When the check failed and ErrorResult reports OK, a record with an empty client
                // number is returned at once; any other answer falls through to the dtb_mandant2
                // step with the failed record.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = String.Empty;
                    lMandantenstamm.Add(mandantenstamm);
                    return lMandantenstamm;
                }
            }
            else
            {
                // ö ********************************
                // ö Einlesen der index.xml Dateien
                FileInfo fi;
                List<string> paths = new List<string>();
                List<string> ls = new List<string>();
                List<string> all_Files_veriedfied = new List<string>();

                // The search covers all subfolders of PathZeitraum, and Windows file-name matching
                // ignores case.
                paths = Directory.EnumerateFiles(PathZeitraum, "unit4coda.txt".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one data file means several fiscal years were supplied, and that is
                // rejected. The count is reported through Error_AnzahlJahre_Result, and a single
                // record with Result false and an empty client number comes back. With no match,
                // the loop below does not run and the earlier record is kept.
                if (paths.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(paths.Count, NameDerKlasse.Split('.').Last()).ToString();
                    paths.Clear();
                    mandantenstamm.Mandantennummer = String.Empty;
                    mandantenstamm.Result = false;
                    lMandantenstamm.Add(mandantenstamm);
                    return lMandantenstamm;
                }

                foreach (var item in paths)
                {
                    mandantenstamm = new Mandantenstamm();

                    // DirectoryInfo on the file path, then Parent, gives the folder that holds the
                    // data file; index.xml is searched only in that folder, not below it.
                    DirectoryInfo info = new DirectoryInfo(item);
                    info = info.Parent;
                    string dSource = String.Empty;
                    if (info.Exists)
                    {
                        dSource = info.FullName;
                    }

                    try
                    {
                        string[] gdpdu_index = Directory.EnumerateFiles(dSource, "index.xml", SearchOption.TopDirectoryOnly).ToArray<string>();

                        foreach (var indexFile in gdpdu_index)
                        {
                            fi = new FileInfo(indexFile);

                            string PathChild = fi.Directory.Name;

                            List<string> DataSupplier = new List<string>();

                            // Document is a instance which could be filled with contents
                            XmlDocument doc = new XmlDocument();
                            // Load contents of index.xml to XML Document object
                            doc.Load(fi.FullName);

                            // GetElementsByTagName finds DataSupplier elements at any depth of the
                            // document.
                            XmlNodeList listXml = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int i = 0; i < listXml.Count; i++)
                            {
                                // Removing every slash turns closing tags into opening ones, so
                                // the child tags become plain separators. Example: <Name>A &amp;
                                // B</Name><Location>Town</Location> becomes <Name>A &amp;
                                // B<Name><Location>Town<Location>, which splits into empty, A
                                // &amp; B, empty, Town, empty. Hence index 1 is the name and index
                                // 3 the location. Slashes inside the values are lost too.
                                DataSupplier.Add(listXml[i].InnerXml.Replace("/", ""));
                            }

                            for (int i = 0; i < DataSupplier.Count; i++)
                            {
                                string[] _Name_Ort = { "<Name>", "<Location>", "<Comment>" };
                                string[] x = DataSupplier[i].Split(_Name_Ort, StringSplitOptions.None);

                                // InnerXml keeps the ampersand escaped, so it is replaced by the
                                // word und. With several DataSupplier elements the last one
                                // overwrites the fields. A block without Location yields too few
                                // parts and throws into the catch below.
                                string Name = x[1].Replace("&amp;", "und");
                                string Ort = x[3];

                                mandantenstamm.Name1 = Name;
                                mandantenstamm.Kurzbezeichnung = Name;
                                mandantenstamm.Ort = Ort;

                                // Result, the source folder and the provider name are set only
                                // once a DataSupplier block was parsed.
                                mandantenstamm.Result = true;
                                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors such as an unreadable index.xml are only shown; processing
                        // continues and the record built so far is still added below.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }

                ls.Clear();
                all_Files_veriedfied.Clear();
            }


            // ö Prüfe, ob dtb_mandant2.csv vorhanden ist.

            // ö ********************************
            // ö Einlesen der dtb_mandant2
            List<string> pathsDtbMandant2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            // dtb_mandant2.csv is searched in all subfolders on every path through this method
            // that reaches here, including a failed check. Any found paths are handed to
            // MandantenstammGespeichert together with the current record.
            if (pathsDtbMandant2.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, pathsDtbMandant2);
            }

            lMandantenstamm.Add(mandantenstamm);
            return lMandantenstamm;

        }


        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // ö Ermitteln der Datei mit den Buchungssätzen
            string buchungssaetze = string.Empty;
            // Every file below Path_Import whose name contains export_ is a candidate; when
            // several match, the last one enumerated wins.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.*", SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(item);
                if (fi.Name.ToLower().Contains("export_"))
                {
                    buchungssaetze = fi.FullName;
                }
            }

            // ö Welche Datenfelder von Unit4 CODA verwendet werden, können über die index.xml ermittelt werden.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // ö Datenfile Buchungssaetze einlesen
            if (!string.IsNullOrEmpty(buchungssaetze))
            {
                // The order matters: the skip-account table is rebuilt from the same file before
                // Buchungssaetze consults kontenrahmen_Alt.SkipKonto_Check. Without a matching
                // file neither step runs and no postings are produced.
                Verdichtungskonten(buchungssaetze, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                Buchungssaetze(buchungssaetze, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            }
        }


        #region DatenEinlesen

        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The column map is always replaced, so a missing index.xml leaves it empty. Both
            // readers then skip every row, because they find no Unterkonto or Konto column.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            List<string> index_paths = new List<string>();
            // Only the first index.xml found anywhere below Path_Import is read.
            index_paths = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

            if (index_paths.Count > 0)
            {
                // ö Beschaffe den Pfad für die index.xml
                DirectoryInfo dBuchungen = new DirectoryInfo(index_paths.First());


                // ö Prüfe ob eine index.xml vorhanden ist
                //   Existiert keine index.xml erfolgt eine Abbruchmeldung
                string indexFile = Path.Combine(index_paths[0]);
                if (File.Exists(indexFile))
                {
                    // Document is a instance which could be filled with contents
                    XmlDocument doc = new XmlDocument();

                    // ö Beinhaltet die Hauptverzeichnisstruktur 
                    try
                    {
                        doc.Load(Path.Combine(index_paths[0]));
                        // Each Table under Media describes one file; only tables whose URL
                        // contains export_ supply the column layout.
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without URL makes SelectSingleNode return null and throws,
                            // which ends the whole scan in the outer catch.
                            string _url = item.SelectSingleNode("URL").InnerText ?? "";
                            if (_url.ToLower().Contains("export_"))
                            {
                                // Each named child of VariableLength is one column, so its running
                                // number is its field position in a data line. Example: children
                                // Periode, Konto, Kontoname map to 0, 1 and 2. A table without
                                // VariableLength throws; the catch below passes the error on to
                                // the outer catch.
                                XmlNode var = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int _index = 0;
                                    // ö Es handelt sich um eine Hauptverzeichnis, und es werden alle Unterverzeichnisse eingelesen.
                                    foreach (XmlNode subNode in var.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            // A child without Name is skipped before the counter
                                            // advances, so it takes no position.
                                            continue;
                                        }

                                        // A repeated name keeps its first position, yet the
                                        // counter still advances past it.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, _index);
                                        }

                                        _index++;
                                    }
                                }
                                catch (Exception)
                                {
                                    throw;
                                }

                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception while loading or scanning lands here. Columns found before
                        // it are discarded, so both readers skip every row afterwards.
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);

                index_paths.Clear();
            }

        }







        private void Verdichtungskonten(string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The skip table is replaced with a new empty one on every run, so only accounts found
            // in this file count as skip accounts.
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // The file is read with the encoding property, which is code page 1252 unless it was
            // changed.
            using (StreamReader sr = new StreamReader(pathBuchungen, encoding))
            {
                // ö Initialisierung der Einleselisten
                
                int row = 0;
                // Reading stops at the end of the file and also at the first empty line, so any
                // rows after a blank line are ignored.
                string line = sr.ReadLine();

                #region Buchungssätze einlesen

                // ö Beginn der Prüfschlaufe
                while (!String.IsNullOrEmpty(line))
                {
                    // ö Initialisierung des Hilfsobjektes lines
                    row++;

                    Buchung lines = new Buchung();

                    // Convertierung der einzelnen Felder
                    string[] arr_line;
                    // Fields are first split with quote handling; if that throws, for example on a
                    // malformed quoted field, the line is split again with quotes treated as plain
                    // text. An exception from this second attempt is not caught and leaves the
                    // method.
                    try
                    {
                        var str = new StringReader(line);
                        var fileSrc = new Microsoft.VisualBasic.FileIO.TextFieldParser(str);
                        fileSrc.Delimiters = new string[] { ";" };
                        fileSrc.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        fileSrc.HasFieldsEnclosedInQuotes = true;
                        arr_line = fileSrc.ReadFields();
                        fileSrc.Dispose();  // fileSrc.Close(); is same as fileSrc.Dispose();
                        str.Dispose();
                        str = null;
                    }
                    catch (Exception ex)
                    {
                        var str = new StringReader(line);
                        var fileSrc = new Microsoft.VisualBasic.FileIO.TextFieldParser(str);
                        fileSrc.Delimiters = new string[] { ";" };
                        fileSrc.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        fileSrc.HasFieldsEnclosedInQuotes = false;
                        arr_line = fileSrc.ReadFields();
                        fileSrc.Dispose();  // fileSrc.Close(); is same as fileSrc.Dispose();
                        str.Dispose();
                        str = null;
                    }

                    try
                    {
                        // ö Belegung der Eigenschaft MANDANT des Hilfsobjektes lines

                        lines.MANDANT = faktoren.Mandant_Nummer_Neu;



                        // Unterkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Unterkonto", out int iUnterkonto))
                        {
                            // Only rows whose Unterkonto value starts with D or K are taken. The
                            // account is read from the field two columns to the left of
                            // Unterkonto, with quotes removed. Example: Unterkonto at index 7
                            // gives the account at index 5.
                            if (arr_line[iUnterkonto].StartsWith("D") || arr_line[iUnterkonto].StartsWith("K"))
                            {
                                lines.KONTO = arr_line[iUnterkonto -2].Replace("\"", "");
                            }
                            else
                            {
                                line = sr.ReadLine();
                                continue;
                            }

                        }
                        else
                        {
                            // Without an Unterkonto column in the map no row can qualify, so every
                            // line is skipped.
                            line = sr.ReadLine();
                            continue;
                        }




                        // dictSkipkonten
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(lines.KONTO))
                        {
                            // Each account is stored once, with value 0, however often it occurs.
                            kontenrahmen_Alt.dictSkipkonten.Add(lines.KONTO, 0);
                        }
                    }

                    // Fehlerbehandlung beim Einlesen der Daten
                    catch (Exception ex)
                    {
                        // Errors such as a row shorter than a mapped index go to ErrorResult with
                        // the row number. OK continues with the next line; anything else stops
                        // reading and keeps the accounts collected so far.
                        if (lines.ErrorResult(ex, row).ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }
                        else
                            return;

                    }

                    // Einlesen der nächste Zeile
                    line = sr.ReadLine();
                }

                #endregion Buchungssätze einlesen
            }
        }






        private void Buchungssaetze(string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // ö Kontolsite zur Vermeidung von Duplizierung
            Dictionary<string, int> skonten = new Dictionary<string, int>();
            // skonten holds each new account number already written as a master record. As a
            // result, a general-ledger account is emitted once even when many postings, or several
            // old accounts, map to it.
            Dictionary<string, int> ukonten = new Dictionary<string, int>();

            using (StreamReader sr = new StreamReader(pathBuchungen, encoding))
            {
                // ö Initialisierung der Einleselisten
                
                int row = 0;
                string line = sr.ReadLine();

                #region Buchungssätze einlesen

                // ö Beginn der Prüfschlaufe
                while (!String.IsNullOrEmpty(line))
                {
                    // ö Initialisierung des Hilfsobjektes lines
                    row++;
                    // Fresh objects are made for each row: the posting, the general-ledger master
                    // record, and the sub-account that is passed to Ermitteln_Konto.
                    Buchung lines = new Buchung();
                    Sachkonto sachkonto = new Sachkonto();
                    Unterkonto unterkonto = new Unterkonto();

                    // Convertierung der einzelnen Felder
                    string[] arr_line;
                    // This uses the same two-pass split as Verdichtungskonten: quotes are honoured
                    // first, then the line is split plainly if that throws.
                    try
                    {
                        var str = new StringReader(line);
                        var fileSrc = new Microsoft.VisualBasic.FileIO.TextFieldParser(str);
                        fileSrc.Delimiters = new string[] { ";" };
                        fileSrc.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        fileSrc.HasFieldsEnclosedInQuotes = true;
                        arr_line = fileSrc.ReadFields();
                        fileSrc.Dispose();  // fileSrc.Close(); is same as fileSrc.Dispose();
                        str.Dispose();
                        str = null;
                    }
                    catch (Exception ex)
                    {
                        var str = new StringReader(line);
                        var fileSrc = new Microsoft.VisualBasic.FileIO.TextFieldParser(str);
                        fileSrc.Delimiters = new string[] { ";" };
                        fileSrc.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        fileSrc.HasFieldsEnclosedInQuotes = false;
                        arr_line = fileSrc.ReadFields();
                        fileSrc.Dispose();  // fileSrc.Close(); is same as fileSrc.Dispose();
                        str.Dispose();
                        str = null;
                    }

                    try
                    {
                        // ö Belegung der Eigenschaft MANDANT des Hilfsobjektes lines

                        lines.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Periode
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out int iBuchungsdatumTag))
                        {
                            // Periode holds the fiscal-year month, and faktoren.BuchungsMonat
                            // turns it into a posting date stored as a short date string. Calendar
                            // month and year are parsed back from that string with the current
                            // culture. A non-numeric period throws and goes to ErrorResult.
                            lines.WjMonat = Convert.ToInt32(arr_line[iBuchungsdatumTag].Replace("\"", string.Empty));
                            lines.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(lines.WjMonat)).ToShortDateString();
                            lines.KaldenderJahrMonat = DateTime.Parse(lines.BUCHUNGSDATUMTAG).Month.ToString();
                            lines.KaldenderJahrJahr = DateTime.Parse(lines.BUCHUNGSDATUMTAG).Year.ToString();
                        }


                        // Konto
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out int iKonto))
                        {
                            // The account starts as the Konto field. If the field two columns to
                            // the right starts with D or K, that value replaces it, matching the
                            // D/K rule in Verdichtungskonten.
                            lines.AltKonto = arr_line[iKonto].Replace("\"", "");

                            if (arr_line[iKonto + 2].StartsWith("D") || arr_line[iKonto + 2].StartsWith("K"))
                            {
                                lines.AltKonto = arr_line[iKonto + 2].Replace("\"", "");
                            }

                            // numerisch
                            if (double.TryParse(lines.AltKonto, out double iKontoZahl))
                            {
                                lines.AltKonto = iKontoZahl.ToString();
                            }

                            // ö Zusammenfassen der Belegung als SachkontenEigenschaften
                            sachkonto.AltKonto = lines.AltKonto;
                            // ö Zusammenfassen der Belegung als SachkontenEigenschaften
                            sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            // The master record is dated at the start of the fiscal year, not at
                            // the posting date.
                            sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                            // ö Prüfe ob AltKonto ein Verdichtungskonto ist.
                            bool skipKonto_Use = false;
                            // SkipKonto_Check receives numeric accounts as Int64 text and all
                            // other accounts unchanged.
                            if (double.TryParse(lines.AltKonto, out double dk1))
                            {
                                skipKonto_Use = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(lines.AltKonto).ToString());
                            }
                            else
                            {
                                skipKonto_Use = kontenrahmen_Alt.SkipKonto_Check(lines.AltKonto);
                            }

                            // Rows whose account the check reports are dropped completely, with no
                            // posting and no master record.
                            if (skipKonto_Use)
                            {
                                // ö sollen Verdichtungskonten nicht einbezogen werden, wird der Datensatz gelöscht
                                line = sr.ReadLine();
                                continue;
                            }


                            // ö Ermitteln der Kontonummer aus der Konversionstabelle
                            lines.KONTO = lines.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            sachkonto.KONTO = lines.KONTO;

                            // When Abgelehnt is set, the posting goes to the static list
                            // Liste_Hinweis_Konten_Buchungen instead of ListeBuchung, and no
                            // master record is made.
                            if (lines.Abgelehnt)
                            {

                                // öö Konto loggen, wenn ein AltKonto keine Umsetzung hat
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(lines);
                                line = sr.ReadLine();
                                continue;
                            }

                        }
                        else
                        {
                            // A missing Konto column means no row can be mapped, so each line is
                            // skipped.
                            line = sr.ReadLine();
                            continue;
                        }



                        // Kontenbezeichnung 4
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontoname", out int iKontobezeichnung))
                        {
                            // Quotes are stripped, and the account name serves as both the long
                            // and the short description.
                            sachkonto.BEZEICHNUNG = arr_line[iKontobezeichnung].Replace("\"", "");
                            sachkonto.KURZBEZ = sachkonto.BEZEICHNUNG;
                        }


                        // Belegdatum 12
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out int iBelegdatum))
                        {
                            // Convert.ToDateTime parses with the current culture, and the date is
                            // then passed with faktoren to
                            // BelegdatumsPruefung_mit_BuchungsdatumTag.
                            lines.BELEGDATUM = arr_line[iBelegdatum].Replace("\"", string.Empty);
                            lines.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(lines.BELEGDATUM), faktoren);
                        }


                        // Belegnummer 13
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out int iBelegnummer))
                        {
                            lines.BELEGNR = arr_line[iBelegnummer].Replace("\"", string.Empty);
                        }


                        // Rechnungsnr1 14
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Rechnungsnr", out int iRechnungsnr))
                        {
                            lines.BELEGNR2 = arr_line[iRechnungsnr].Replace("\"", string.Empty);
                        }


                        // BuchungstextZeile 15
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BuchungstextZeile", out int iText))
                        {
                            // Semicolons in the text are replaced by spaces, so the stored text
                            // never contains the file's delimiter.
                            lines.BUCHUNGSTEXT = arr_line[iText].Replace("\"", string.Empty).Replace(";", " ");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out int iBetragVorzeichen))
                        {
                            lines.BetragVorzeichen = arr_line[iBetragVorzeichen].Replace("\"", string.Empty);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Euro", out int iEuro))
                        {
                            lines.BETRAG = Convert.ToDouble(arr_line[iEuro].Replace("\"", string.Empty));
                        }

                        // Only credit, in any letter case, books to Haben; every other value books
                        // the same amount to Soll. Example: SollHaben Credit with Euro 100 gives
                        // BetragHaben 100.
                        if (lines.BetragVorzeichen.ToLower() == "credit")
                        {
                            lines.BetragHaben = lines.BETRAG;
                        }
                        else
                        {
                            lines.BetragSoll = lines.BETRAG;
                        }




                        // Every posting gets BUCHUNGSSL 4 and the clearing account from
                        // Neu_Skr_VerrechnungsKonto as GEGENKONTO, so all postings share one
                        // counter account.
                        lines.BUCHUNGSSL = "4";
                        lines.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // The posting is stored before the master-record step, so D/K rows still
                        // yield postings even though they get no master record.
                        thirdPartyProvidersImport.ListeBuchung.Add(lines);


                        // ö Die Stammdaten werden aus den Sachkonten und / oder Unterkonten ermittelt.
                        // ö Es ist nicht notwendig, die Länderkonten doppelt zu legen.

                            // öö Prüfe, ob das Konto bereits in der Liste vorhanden ist
                            if (!skonten.ContainsKey(sachkonto.KONTO))
                            {
                                // Accounts whose old number starts with D or K get no
                                // general-ledger record; here the continue only moves on to the
                                // next line early.
                                if (sachkonto.AltKonto.StartsWith("D") || sachkonto.AltKonto.StartsWith("K"))
                                {
                                    // Debitoren
                                    line = sr.ReadLine();
                                    continue;

                                }
                                else
                                {
                                    // The first row seen for a new account number decides its
                                    // description in the master list.
                                    skonten.Add(sachkonto.KONTO, 0);
                                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                                }

                            }


                    }

                    // Fehlerbehandlung beim Einlesen der Daten
                    catch (Exception ex)
                    {
                        // ErrorResult decides between continuing with the next line (OK) and
                        // leaving the method. Leaving also skips the sorting below, while entries
                        // already added stay in the lists.
                        if (lines.ErrorResult(ex, row).ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }
                        else
                            return;

                    }


                    // Einlesen der nächste Zeile
                    line = sr.ReadLine();
                }

                #endregion Buchungssätze einlesen
            }

            // ö Ausgabe der Satzliste sortiert nach Konto DATEI_KZ und aufsteigend
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // This list, like the general-ledger list above it, is ordered numerically:
            // sub-accounts by KONTO, then by UKTO_KONTONR. Every such value must parse as Int64,
            // otherwise Convert.ToInt64 throws here, outside the row error handling.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        #endregion DatenEinlesen
        /// <summary>
        /// Code page 1252 is the default. Both readers open the data file with this encoding, so to
        /// read a file in another code page it must be set before DatenEinlesen.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

    }
}
