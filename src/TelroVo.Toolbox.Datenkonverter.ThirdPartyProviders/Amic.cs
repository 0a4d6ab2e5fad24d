/*
 * Detects and reads a bookkeeping export made of an index.xml field description, a
 * semicolon-separated positions CSV and a trial balance CSV whose name contains "susa". CanConvert
 * checks that all three files are present. MandantenstammAusWirtschaftsjahr reads the client's
 * name and place from index.xml, derives chart-of-accounts parameters by matching account
 * descriptions in the positions file, and sets faktoren.Path_Import. DatenEinlesen must run after
 * that: it maps field names to column positions into Dict_Buchungen, builds ledger, debtor and
 * creditor master records from the positions rows, and turns trial balance rows into carry-forward
 * bookings and sorted balance lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. Most properties are fixed flags telling the caller which
    /// import areas apply: client, ledger accounts, debtors, creditors and balance lists are
    /// enabled and checked, while postings, open items, assets and prefixes are off.
    /// </summary>
    internal class Amic : IThirdPartyProvider
    {
        /// <summary>
        /// Code page 1252 encoding used for every CSV read in this class; it is settable, so a
        /// caller can change it before any file is read.
        /// </summary>
        public Encoding encoding { get;  set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Parsed rows of the positions file. GetBuchungen fills it on first use and nothing here
        /// resets it, so later calls return the rows of the first path read.
        /// </summary>
        private List<string[]> listeBuchungen;

        /// <summary>
        /// Fixed label reported to the caller as the preparation type.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Automatically { get; set ; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        public bool chk_Buchungen_Enabled { get { return false; } }
        public bool chk_Buchungen_Checked { get { return false; } }
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        public bool chk_Mandant_Enabled { get { return true; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// The class does not override ToString, so this is the namespace-qualified type name;
        /// callers take Split('.').Last() to get the bare class name "Amic".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Returns true only when the given paths contain a file name holding "positionen", one
        /// named exactly "index.xml" and one holding "susa", compared in lower case. Example:
        /// {"Positionen_2023.csv", "INDEX.XML", "Susa.csv"} gives true; without the susa file, or
        /// for an empty sequence, it gives false. Path order does not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            const string positionenDatei = "positionen";
            const string indexDatei = "index.xml";
            const string susaDatei = "susa";
            bool positionenGefunden = false;
            bool indexGefunden = false;
            bool susaGefunden = false;

            foreach (var pfad in FremdanbieterInfos)
            {
                // FileInfo only supplies the name part here; the file is not required to exist.
                var datei = new FileInfo(pfad);
                if (datei.Name.ToLower().Contains(positionenDatei)) positionenGefunden = true;
                // Exact equality, unlike the substring checks for the other two files, so a name
                // such as "index.xml.bak" does not count.
                if (datei.Name.ToLower().Equals(indexDatei)) indexGefunden = true;
                if (datei.Name.ToLower().Contains(susaDatei)) susaGefunden = true;
            }
            return positionenGefunden && indexGefunden && susaGefunden;
        }

        /// <summary>
        /// Provider names this class answers for; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "Amic" };
        }

        /// <summary>
        /// True when ProviderName equals one entry of EmbeddedProvider exactly (case-sensitive);
        /// any other value, including null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            var embedded = EmbeddedProvider();
            foreach (var item in embedded)
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Parses the positions file once with ";" as separator and the class encoding, then serves
        /// the cached rows; the path argument is ignored on every later call.
        /// </summary>
        private List<string[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null) listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            return listeBuchungen;
        }

        /// <summary>
        /// Builds the client master record for one fiscal-year folder and returns it in a list. In
        /// manual mode the folder is checked first; in any other mode it is taken as valid. Exactly
        /// one index.xml must exist below the folder: none gives an empty list, several give one
        /// record with Result false and an empty client number. With one file the name, place,
        /// chart parameters and optional stored data are filled in and one record is returned. Sets
        /// faktoren.Path_Import, which DatenEinlesen depends on.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();

            var mandantenstammList = new List<Mandantenstamm>();
            FileInfo fileInfo;
            var mandant = new Mandantenstamm();
            var dict = new Dictionary<string, int>();

            // Only the exact string "manuell" selects the manual check; every other value skips
            // straight to reading with Result set true.
            if (ErkennungArt == "manuell") 
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
                if (!mandant.Result)
                {
                    // A placeholder record with an empty client number is returned only when
                    // ErrorResult yields "OK". Otherwise Result stays false, the block below is
                    // skipped and an empty list comes back.
                    if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                    {
                        mandant.Mandantennummer = string.Empty;
                        mandantenstammList.Add(mandant);
                        return mandantenstammList;
                    }
                }
                
            }
            else mandant.Result = true;

            if (mandant.Result) //Es sollte die Datei index.xml geben, da dort Mandantennummer + Bestandsdaten definert sind.
            {
                List<string> items = new List<string>();
                // Searches all subdirectories; the count decides the path below.
                items = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

                // Several index.xml files mean several exports below the chosen folder; the count
                // and bare class name go to Error_AnzahlJahre_Result and a record with Result
                // false is returned at once.
                if (items.Count > 1)
                {
                    mandant.Error_AnzahlJahre_Result(items.Count, NameDerKlasse.Split('.').Last()).ToString();
                    items.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    mandantenstammList.Add(mandant);
                    return mandantenstammList;
                }

                if (items.Count == 1)
                {
                    foreach (var item in items)
                    {
                        // DatenEinlesen and DatenfelderErmitteln later search this folder, so it
                        // has to be set here before they run.
                        faktoren.Path_Import = PathZeitraum;
                        
                        string indexPfad = items.FirstOrDefault();

                        if (File.Exists(indexPfad))
                        {
                            fileInfo = new FileInfo(indexPfad);
                            var dir = fileInfo.Directory.Name;

                            var lines = new List<string>();
                            XmlDocument doc = new XmlDocument();
                            doc.Load(fileInfo.FullName);
                            // Each DataSupplier element's inner XML is kept with every "/"
                            // removed, which turns closing tags into copies of the opening tags so
                            // that the split below can cut out the text between them.
                            XmlNodeList ndlst = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int childrenIndex = 0; childrenIndex < ndlst.Count; childrenIndex++)
                            {
                                 lines.Add(ndlst[childrenIndex].InnerXml.Replace("/", ""));
                            }

                            for (int i = 0; i < lines.Count; i++)
                            {
                                var del = new string[] { "<Name>", "<Location>", "<Comment>" };
                                // Trace: "<Name>A &amp;
                                // B</Name><Location>Town</Location><Comment>x</Comment>" becomes
                                // "<Name>A &amp; B<Name><Location>Town<Location>..." after
                                // removing slashes, and splitting on the three opening tags gives
                                // ["", "A &amp; B", "", "Town", "", "x", ""], so index 1 is the
                                // name and index 3 is the place. Any slash inside the name or
                                // place text is removed as well.
                                var parts = lines[i].Split(del, StringSplitOptions.None);

                                // InnerXml keeps the ampersand escaped as "&amp;", which is
                                // replaced by "und"; with several DataSupplier elements the last
                                // one sets the values.
                                string name = parts[1].Replace("&amp;", "und");
                                string ort = parts[3];

                                mandant.Name1 = name;
                                mandant.Kurzbezeichnung = name;
                                mandant.Ort = ort;
                                // The folder that holds index.xml is recorded as the location of
                                // the original data.
                                mandant.PathOriginalFibu = fileInfo.DirectoryName;
                                mandant.Provider = NameDerKlasse.Split('.').Last();
                                mandant.Result = true;
                            }
                        }

                        // Any exception in the parameter detection (missing file, short row,
                        // non-numeric number) is swallowed, and the record keeps whatever was set
                        // before the failure.
                        try
                        {
                            List<string> dictIndexXml = new List<string>();
                            List<string> lineList = new List<string>();
                            List<int> periodeList = new List<int>();
                            List<int> berufsgruppenNummerList = new List<int>();
                            List<int> wzNummerList = new List<int>();
                            // Only the first positions*.csv found is used for detecting
                            // parameters.
                            dictIndexXml = Directory.EnumerateFiles(PathZeitraum, "positionen*.csv".ToLower(), SearchOption.AllDirectories).ToList();

                            if (dictIndexXml.Count > 0)
                            {
                                // Zero-based columns after splitting a row on ';': column 7 holds
                                // the account description and column 6 the account number.
                                int index = 7;
                                int spalteWert = 6;

                                string ucd = string.Empty;
                                string kf = string.Empty;
                                string gt = string.Empty;
                                string ka = string.Empty;
                                string edv = string.Empty;
                                string sv = string.Empty;
                                string vk = string.Empty;

                                lineList = File.ReadAllLines(dictIndexXml[0], encoding).ToList();
                                // Each of the seven scans takes the first row whose description,
                                // without quotes and in lower case, starts with a fixed text, and
                                // stores that row's account number. Passing it through Int64 drops
                                // quotes and leading zeros, e.g. "\"01200\"" becomes "1200". With
                                // no matching row the value stays empty; a row with fewer than
                                // eight fields makes ElementAt throw, which ends the whole
                                // detection in the catch below.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        ucd = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        ucd = Convert.ToString(Convert.ToInt64(ucd));
                                        break;
                                    }
                                }
                                // Same scan for the receivables description; the result goes into
                                // kf.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                    {
                                        kf = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        kf = Convert.ToString(Convert.ToInt64(kf));
                                        break;
                                    }
                                }
                                // Same scan for the "geldtransit" description; the result goes
                                // into gt.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        gt = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        gt = Convert.ToString(Convert.ToInt64(gt));
                                        break;
                                    }
                                }
                                // Same scan for the cash description; the result goes into ka.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        ka = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        ka = Convert.ToString(Convert.ToInt64(ka));
                                        break;
                                    }
                                }
                                // Same scan for the "edv" description; the result goes into edv.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        edv = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        edv = Convert.ToString(Convert.ToInt64(edv));
                                        break;
                                    }
                                }
                                // Same scan for the ledger carry-forward description; the result
                                // goes into sv.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                    {
                                        sv = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        sv = Convert.ToString(Convert.ToInt64(sv));
                                        break;
                                    }
                                }
                                // Same scan for the payables description; the result goes into vk.
                                for (int lineCount = 0; lineCount < lineList.Count; lineCount++)
                                {
                                    if (lineList[lineCount].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        vk = lineList[lineCount].Split(';').ElementAt(spalteWert).Replace("\"", string.Empty);
                                        vk = Convert.ToString(Convert.ToInt64(vk));
                                        break;
                                    }
                                }
                                // The seven numbers are passed in a fixed order (bank,
                                // receivables, transit, cash, edv, carry-forward, payables); an
                                // empty string stands for a description that was not found.
                                mandant.SkrParameter(mandant, ucd, kf, gt, ka, edv, sv, vk);
                                // When the ledger account length is numeric and at least 4, person
                                // accounts get one digit more, e.g. 4 gives 5, and all three
                                // length modes are labelled accordingly; shorter or non-numeric
                                // lengths leave these fields untouched.
                                if (int.TryParse(mandant.LaengeSachkonten, out _))
                                    if (Convert.ToInt32(mandant.LaengeSachkonten) >= 4)
                                    {
                                        mandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandant.LaengeSachkonten) + 1);
                                        mandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                                        mandant.Art_Laenge_Debitoren = "Sachkonten +1";
                                        mandant.Art_Laenge_Kreditoren = "Sachkonten +1";
                                    }

                            }
                            // If Result has turned false by now, the record is returned with an
                            // empty client number before any stored data is merged.
                            if (!mandant.Result)
                            {
                                mandant.Mandantennummer = string.Empty;
                                mandantenstammList.Add(mandant);
                                return mandantenstammList;
                            }

                            // Clears only local lists; the values already written to mandant stay.
                            periodeList.Clear();
                            dictIndexXml.Clear();
                            lineList.Clear();
                        }
                        catch 
                        {
                        }
                        // An optional dtb_mandant2.csv anywhere below the folder is handed to
                        // MandantenstammGespeichert; this runs even when the detection above
                        // failed.
                        var dtb_mandant2 = new List<string>();
                        dtb_mandant2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        if (dtb_mandant2.Count > 0) mandant.MandantenstammGespeichert(mandant, dtb_mandant2);

                        // The loop runs once because exactly one index.xml was found, so the list
                        // ends up with a single record.
                        mandantenstammList.Add(mandant);
                    }
                }
            }
            return mandantenstammList;
        }

        /// <summary>
        /// Finds the positions and susa CSV files below Path_Import (the last match of each wins; a
        /// name containing both counts as positions). The field map is built first because Konten
        /// reads every column through Dict_Buchungen. Master accounts come from the positions file;
        /// the trial balance then yields carry-forward bookings followed by the balance lists. Each
        /// step runs only when its file was found.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            var buchungsliste = new List<Buchung>();
            FileInfo fileInfo;
            string file = string.Empty;
            string file_Susa = string.Empty;

            var allFiles = Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories);
            foreach (var currentfile in allFiles)
            {
                fileInfo = new FileInfo(currentfile);
                var fi = fileInfo.Name.ToLower();
                if (fi.Contains("positionen")) file = fileInfo.FullName;
                else if (fi.Contains("susa")) file_Susa = fileInfo.FullName;
            }

            // Must come before Konten: without the map entry for KTONR every positions row is
            // skipped.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(file))
            {
                Konten(file, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

                // The trial balance is processed whether or not a positions file exists.
                if (!string.IsNullOrEmpty(file_Susa))
                {
                    // Booking generation runs before Saldenliste, which fills and sorts the
                    // balance lists.
                    Buchungen_Saldenliste(file_Susa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    Saldenliste(file_Susa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            
        }

        /// <summary>
        /// Rebuilds Dict_Buchungen from the first index.xml below Path_Import. For every Table
        /// under a Media element whose URL contains "positionen", each VariableLength child with a
        /// Name child is mapped to its column position. Example: children named KTONR, KTOBEZ,
        /// BETRAG give KTONR→0, KTOBEZ→1, BETRAG→2. With no index.xml the map simply stays empty.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            var dictIndexXml = "index.xml";
            var items = new List<string>();
            items = Directory.EnumerateFiles(faktoren.Path_Import, dictIndexXml.ToLower(), SearchOption.AllDirectories).ToList();

            if (items.Count > 0)
            {
                // DirectoryInfo is built over the file path, so FullName is the path of index.xml
                // itself, and Path.Combine with one argument returns it unchanged.
                DirectoryInfo item = new DirectoryInfo(items.First());
                if (File.Exists(Path.Combine(item.FullName)))
                {
                    var doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(item.FullName));
                        // "//Media//Table" selects Table elements at any depth below any Media
                        // element.
                        foreach (XmlNode preContents in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((preContents.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("positionen"))
                            {
                                var variablelength = preContents.SelectSingleNode("VariableLength");
                                // A table without a VariableLength node throws when its children
                                // are read; this inner catch ignores that table and keeps going
                                // with the others.
                                try
                                {
                                    // Column position counter; it advances for every named child,
                                    // including names already in the map, so positions still line
                                    // up with the CSV columns.
                                    int pos = 0;
                                    foreach (XmlNode c in variablelength.ChildNodes)
                                    {
                                        var GDPdU = new Datenfeld();

                                        try
                                        {
                                            // A child without a Name node throws here and is
                                            // skipped by continue before pos is raised, so it does
                                            // not take up a column position.
                                            GDPdU.Feld = c.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // For a repeated field name the first position is kept.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(GDPdU.Feld)) thirdPartyProvidersImport.Dict_Buchungen.Add(GDPdU.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A load or parse failure only shows this message; the method returns
                        // normally with the map empty or partly filled, and later steps skip rows
                        // whose fields are missing.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank."
                            , "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden."
                     , "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);

                items.Clear();
            }                                                                       
        }

        /// <summary>
        /// Builds master records from every positions row. KTONR is converted to the new chart, and
        /// a result such as "4000.1" is split into a main account and a sub account. The old number
        /// decides the type: up to 9999 ledger, 10000 to 69999 debtor, anything higher creditor
        /// (e.g. 1200 → ledger, 10001 → debtor, 70001 → creditor). Accounts repeat across rows, so
        /// each list keeps only the first record per converted number. All four lists are sorted at
        /// the end, except after an early return.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var items = GetBuchungen(path);
            int bucungCount = 0;
            foreach (var buchungen in items)
            {
                // One-based row counter passed to the error dialog.
                bucungCount++;

                var stammSachkonto = new Sachkonto();
                var stammUnterKonto = new Unterkonto();
                var stammpersonenkonto = new Personenkonto();

                try
                {
                    // Master records are dated at the start of the fiscal year.
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stammpersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammpersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out int val))
                    {
                        stammSachkonto.AltKonto = buchungen[val].Replace("\"", "");
                        // Numbers are normalised through double, e.g. "01200" becomes "1200";
                        // non-numeric text is kept as it is.
                        if (double.TryParse(stammSachkonto.AltKonto, out double altKonto)) stammSachkonto.AltKonto = altKonto.ToString();
                        // Maps the old number into the new chart depending on whether a chart
                        // change is active; the result may carry a sub account after a dot.
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A dotted result can still pass this numeric check and is split further
                        // below.
                        if (double.TryParse(stammSachkonto.KONTO , out double kontoKr))
                        {
                            //Weiter
                        }
                        else
                        {
                            // A non-numeric result is recorded as rejected on the hint list only
                            // without a chart change; with a chart change the row is dropped
                            // without a note.
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammSachkonto.Abgelehnt = true;
                                // The hint list is reached through the type, not the instance, so
                                // it is shared across all imports.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                    }
                    else continue;

                    // Double spaces are removed outright, e.g. "Bank  Giro" becomes "BankGiro";
                    // the same text serves as short name and full name.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBEZ", out val))
                    {
                        stammSachkonto.KURZBEZ = buchungen[val].Replace("\"", string.Empty).Replace("  ", string.Empty);
                        stammSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ;
                    }

                    // For "4000.1" the main account becomes "4000" and a sub account "1" is built
                    // from the client number, fiscal-year start, description and main number. The
                    // main record's names are then cleared so it does not take the sub account's
                    // label. A non-numeric client number throws here and reaches the catch.
                    var splits = stammSachkonto.KONTO.Split('.');
                    if (splits.Length > 1)
                    {
                        stammSachkonto.KONTO = splits[0];
                        stammUnterKonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,splits[1], stammSachkonto.BEZEICHNUNG, splits[0]);
                        stammSachkonto.KURZBEZ = "";
                        stammSachkonto.BEZEICHNUNG = "";
                    }
                    // The type comes from the old number, not the converted one; a non-numeric old
                    // number leaves the type unset, and none of the branches below runs.
                    if (long.TryParse(stammSachkonto.AltKonto, out long res))
                    {
                        if (res <= 9999) stammSachkonto.TypKonto = "s";
                        else if (res >= 10000 && res <= 69999) stammSachkonto.TypKonto = "d";
                        else stammSachkonto.TypKonto = "k";
                    }
                    
                    

                    if (stammSachkonto.TypKonto == "s")
                    {
                         // The number is extended according to faktoren before the duplicate
                         // check, so the check compares extended numbers.
                         stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                        if (thirdPartyProvidersImport.ListeStammSachkonten.Find(y => y.KONTO == stammSachkonto.KONTO) == null) thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);
                        // Sub accounts are appended when the record type is "UK", keeping only
                        // the first record per main and sub account number.
                        if (stammUnterKonto.SATZARTUKTO == "UK" && thirdPartyProvidersImport.ListeStammUnterkonten.Find(y => y.KONTO == stammUnterKonto.KONTO && y.UKTO_KONTONR == stammUnterKonto.UKTO_KONTONR) == null) thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterKonto);
                    }
                    else if (stammSachkonto.TypKonto == "d")
                    {
                        stammpersonenkonto.AltKonto = stammSachkonto.AltKonto;
                        if (double.TryParse(stammpersonenkonto.AltKonto, out double altKonto)) stammpersonenkonto.AltKonto = altKonto.ToString();

                        stammpersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammpersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // With a multiplier above 1 the converted number is scaled, e.g. 10001 ×
                        // 10 = 100010; a non-numeric number throws and goes to the catch.
                        if (faktoren.Multiplikator_Personenkonten > 1) stammpersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammpersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // A number outside the debtor range opens a dialog. OK records the account
                        // as a hint and continues; any other answer ends the whole method at once,
                        // leaving the lists unsorted.
                        if (Convert.ToInt64(stammpersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammpersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            //Keine manuelle Zuordnung
                            if (stammpersonenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammpersonenkonto);
                                continue;
                            }
                            return;
                        }
                        else
                        {
                            stammpersonenkonto.KURZBEZ = stammSachkonto.KURZBEZ;
                            stammpersonenkonto.BEZEICHNUNG = stammSachkonto.BEZEICHNUNG;

                            // Only the first debtor per converted number is kept.
                            if (thirdPartyProvidersImport.ListeStammDebitoren.Find(y => y.KONTO == stammpersonenkonto.KONTO) == null) thirdPartyProvidersImport.ListeStammDebitoren.Add(stammpersonenkonto);
                        }
                    }
                    else if (stammSachkonto.TypKonto == "k")
                    {
                        stammpersonenkonto.AltKonto = stammSachkonto.AltKonto;
                        if (double.TryParse(stammpersonenkonto.AltKonto, out double altKonto)) stammpersonenkonto.AltKonto = altKonto.ToString();
                        stammpersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammpersonenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1) stammpersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammpersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // Same range check for creditors, with the same OK-continues and
                        // otherwise-abort behaviour.
                        if (Convert.ToInt64(stammpersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stammpersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            //Keine manuelle Zuordnung
                            if (stammpersonenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammpersonenkonto);
                                continue;
                            }
                            return;
                        }
                        else 
                        {
                            stammpersonenkonto.KURZBEZ = stammSachkonto.KURZBEZ;
                            stammpersonenkonto.BEZEICHNUNG = stammSachkonto.BEZEICHNUNG;
                            // Only creditors get an explicit type here; debtor records keep their
                            // default.
                            stammpersonenkonto.TypKonto = "K";
                            if (thirdPartyProvidersImport.ListeStammKreditoren.Find(y => y.KONTO == stammpersonenkonto.KONTO) == null) thirdPartyProvidersImport.ListeStammKreditoren.Add(stammpersonenkonto);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Passes the exception and row number; OK moves on to the next row, any other
                    // answer stops processing without sorting.
                    if (stammSachkonto.ErrorResult(ex, bucungCount).ToString() == "OK") continue;
                    else
                    {
                        return;
                    }
                }
            }
            // Convert.ToInt64 runs outside the row try block, so every stored KONTO must be
            // numeric at this point.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each positions row into a posting. Rows whose old account is on the skip list, or
        /// whose account or counter account is rejected, are not imported; rejections go to the
        /// shared hint list. The date comes from PERIODE and is replaced by BELDAT when that column
        /// exists. The amount is rounded and negated, and zero-amount rows are dropped. The booking
        /// key is "7" when either side is a carry-forward account, otherwise "4".
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, List<Buchung> buchungsliste, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var items = GetBuchungen(path);
            int bucungCount = 0;
            foreach (var buchungen in items)
            {
                bucungCount++;

                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                var bankenSkrProvider = string.Empty;
                var BankSkrBuchungsText = string.Empty;

                try
                {
                    //BLOCK WW-------------------------------------------------------------------------->
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    //BLOCK B--------------------------------------------------------------------------->
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out int val))
                    {
                        buchung.AltKonto = buchungen[val].Replace("\"", "");
                        if (double.TryParse(buchung.AltKonto, out double altKonto)) buchung.AltKonto = altKonto.ToString();

                        //'Prüfen, ob in BLOCK_SW ein Skip-Nummern-Eintrag vorliegt.

                        bool skipKonto = false;
                        // A numeric old number is checked against the skip list in its Int64 form,
                        // e.g. "1200"; other text is checked as it stands.
                        if (double.TryParse(buchung.AltKonto, out double accountNumber)) skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        else skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        if (skipKonto) continue;

                        // The converted account is stored as text; Ermitteln_Konto can mark the
                        // posting as rejected, which is checked immediately after.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        //------------------------------------>
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else continue;
                    //BLOCK G--------------------------------------------------------------------------->
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTONR", out val))
                    {
                        // Quotes and ">" are removed from the counter account before it is
                        // normalised and converted.
                        buchung.AltGegenkonto = buchungen[val].Replace("\"", "").Replace(">", string.Empty);
                        if (double.TryParse(buchung.AltGegenkonto, out double altGegenkonto)) buchung.AltGegenkonto = altGegenkonto.ToString();

                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        //------------------------------------>
                        if (buchung.Abgelehnt)
                        {
                            // For a rejected counter account the hint entry shows the counter
                            // account numbers in the account fields, so the message names the
                            // account that failed.
                            buchung.AltKonto = buchung.AltGegenkonto;
                            buchung.KONTO = buchung.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    //----BLOCK BA
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BA", out val))
                    {
                        //Es wird hier der Block BA-KZ genutzt, um Strings wie OP-Verwaltung zu bezeichnen. 
                        //Sehr wahrscheinlich, da der Block BA = Geschäftsvorfall = TORDEREL-BuchungsschlüssellKZ entspricht.
                        var a = buchungen[val].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }
                    
                    // PERIODE is a fiscal-year month; BuchungsMonat turns it into a date, from
                    // which the calendar month and year are taken.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out val))
                    {
                        //'BUCHUNGSDATUMTAG holen.
                        buchung.WjMonat = Convert.ToInt32(buchungen[val].Replace("\"", string.Empty));
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    // When a document date exists it is checked against the booking date first,
                    // then replaces the date from PERIODE, and the fiscal-year month is
                    // recalculated from Wj_Beginn. An empty or unparsable date throws into the
                    // catch.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELDAT", out val))
                    {
                        buchung.BELEGDATUM = buchungen[val].Replace("\"", "");
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM),faktoren);

                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    // Semicolons in the voucher number become "-".
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELNR", out val)) 
                        buchung.BELEGNR = buchungen[val].Replace("\"", "").Replace(";", "-");
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBESCHR", out val)) 
                        buchung.BUCHUNGSTEXT = buchungen[val].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    // The debit/credit marker is kept as read.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out val)) 
                        buchung.BetragVorzeichen = buchungen[val].Replace("\"", "");

                    // Amounts are rounded to two decimals and negated, e.g. 123.456 becomes
                    // -123.46; an empty field leaves BETRAG as it was.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out val))
                    {
                        if (!string.IsNullOrEmpty(buchungen[val].Replace("\"", "")))
                        {
                            buchung.BETRAG = (Math.Round(Convert.ToDouble(buchungen[val].Replace("\"", "")), 2)) * -1;
                            if (buchung.BetragVorzeichen.ToLower().Equals("h")) { }
                        }
                    }

                    //NUR falls BETRAG mit 0.00 !!!!
                    if (buchung.BETRAG == 0)continue;
                    
                    // The row ID is used both as sort key and as second voucher number.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ID", out val)) 
                    {
                        buchung.SortNumber = buchungen[val].Replace("\"", "");
                        buchung.BELEGNR2 = buchung.SortNumber;
                    }

                    // The carry-forward accounts are checked in the order ledger, debtor, creditor
                    // against both sides; any match sets key "7" and copies the amount into the
                    // carry-forward amount.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else buchung.BUCHUNGSSL = "4";

                    /////Letzter Schritt---------------------------------------------------->
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // OK skips to the next row; any other answer ends the method, keeping the
                    // postings added so far.
                    if (buchung.ErrorResult(ex, bucungCount).ToString() == "OK") continue;
                    else
                    {
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Builds tax postings from the positions rows. The account comes from STKTONR: empty
        /// leaves it unset, "0" skips the row, and a rejected account goes to the hint list. The
        /// amount comes from STBETRAG, rounded but not negated, and the counter account depends on
        /// the debit/credit marker. Dates, voucher fields and booking key follow the same rules as
        /// in Buchungen.
        /// </summary>
        private void Buchungen_Steuer(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, List<Buchung> buchungsliste, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var items = GetBuchungen(path);
            int bucungCount = 0;
            foreach (var buchungen in items)
            {
                bucungCount++;

                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                var bankenSkrProvider = string.Empty;
                var BankSkrBuchungsText = string.Empty;

                string altStKonto = string.Empty;
                string KontoUStKz = string.Empty;
                string GegenkontoUStKz = string.Empty;

                try
                {
                    //BLOCK WW-------------------------------------------------------------------------->
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    //BLOCK BA-------------------------------------------------------------------------->
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BA", out int val))
                    {
                        var a = buchungen[val].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }
                    //BLOCK B--------------------------------------------------------------------------->
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STKTONR", out val))
                    {
                        buchung.AltKonto = buchungen[val].Replace("\"", "");
                        if (double.TryParse(buchung.AltKonto, out double altKonto)) buchung.AltKonto = altKonto.ToString();

                        if (string.IsNullOrEmpty(buchung.AltKonto)) { }
                        else
                        {
                            //Steuerkonto 0 Stornovermerk
                            if (buchung.AltKonto == "0") continue;
                            // The tax account number is converted through Ermitteln_Konto, which
                            // can mark the posting as rejected.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                    }
                    else continue;

                    // altStKonto ends up holding the value Ermitteln_Konto returns for this
                    // posting; it is the counter account for rows not marked "h".
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out val))
                    {
                        altStKonto = buchungen[val].Replace("\"", "");
                        if (double.TryParse(altStKonto, out double altKonto)) altStKonto = altKonto.ToString();

                        altStKonto = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    }
                    //BLOCK G--------------------------------------------------------------------------->
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTONR", out val))
                    {
                        // Only a numeric counter account is stored in AltGegenkonto before
                        // conversion; the converted value is kept in KontoUStKz.
                        KontoUStKz = buchungen[val].Replace("\"", "").Replace(">", string.Empty);
                        if (double.TryParse(KontoUStKz, out double acountNumber)) buchung.AltGegenkonto = acountNumber.ToString();
                        KontoUStKz = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    }
                    //BLOCK PERIODE
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out val))
                    {
                        //BUCHUNGSDATUMTAG holen.
                        buchung.WjMonat = Convert.ToInt32(buchungen[val].Replace("\"", string.Empty));
                        // Same date rules as in Buchungen: the PERIODE month first, then BELDAT if
                        // present.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELDAT", out val))
                    {
                        buchung.BELEGDATUM = buchungen[val].Replace("\"", "");
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELNR", out val)) 
                        buchung.BELEGNR = buchungen[val].Replace("\"", "").Replace(";", "-");
                    //----Block Afaschlüssel-----------NICHT BEI STEUER!

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBESCHR", out val)) 
                        buchung.BUCHUNGSTEXT = buchungen[val].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out val)) 
                        buchung.BetragVorzeichen = buchungen[val].Replace("\"", "");

                    // A marker of "h" in any case takes KontoUStKz as counter account, any other
                    // marker altStKonto; a missing marker makes ToLower throw into the catch.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STBETRAG", out val))
                    {
                        if (!string.IsNullOrEmpty(buchungen[val].Replace("\"", "")))
                        {
                            buchung.BETRAG = (Math.Round(Convert.ToDouble(buchungen[val].Replace("\"", "")), 2));
                            if (buchung.BetragVorzeichen.ToLower().Equals("h")) buchung.GEGENKONTO = KontoUStKz;
                            else buchung.GEGENKONTO = altStKonto;
                        }
                    }

                    //NUR falls BETRAG mit 0.00 !!!!
                    if (buchung.BETRAG == 0) continue;
                    
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ID", out val))
                    {
                        buchung.SortNumber = buchungen[val].Replace("\"", "");
                        buchung.BELEGNR2 = buchung.SortNumber;
                    }

                    // Carry-forward detection as in Buchungen, checked in the same order.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else buchung.BUCHUNGSSL = "4";
                    /////Letzter Schritt---------------------------------------------------->
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // OK continues with the next row; any other answer ends the method.
                    if (buchung.ErrorResult(ex, bucungCount).ToString() == "OK") continue;
                    else
                    {
                        return;
                    }
                }
            }
        }
  
        /// <summary>
        /// Reads the trial balance fresh, without the positions cache. Columns: 0 account, 1
        /// description, 6 opening balance with an "s" or "h" suffix, 7 debit movement, 8 credit
        /// movement. When Aufbereitung_Buchungssatz is 0, each row yields up to three postings: the
        /// opening balance at the fiscal-year start with key "7", and the debit and credit
        /// movements at the fiscal-year end with key "4" against the clearing account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var kontenkreisList = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int kontenkreisCount = 0;

            foreach (var item in kontenkreisList)
            {
                kontenkreisCount++;
                var saldo = new Saldo();
                var unterkonto = new Unterkonto();

                try
                {
                    saldo.AltKonto = item[0].Replace("\"", "");
                    // The old number goes through Int64 first, dropping leading zeros; a
                    // non-numeric value throws into the catch.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                    // The sub account part after the dot is kept so the postings can carry it in
                    // UKONTO_KONTO.
                    var splits = saldo.KONTO.Split('.');
                    if (splits.Length > 1)
                    {
                        saldo.KONTO = splits[0];
                        unterkonto.UKTO_KONTONR = splits[1];
                        
                    }

                    // The number is extended according to faktoren; a resulting "0" drops the row.
                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    if (saldo.KONTO == "0") continue;

                    saldo.BEZEICHNUNG = item[1].Replace("\"", "");

                    // "150s" gives EbSaldo 150 and EbSoll 150; "150h" gives EbSaldo -150 and
                    // EbHaben 150. A value without an "s" suffix takes the credit branch.
                    string SaldoEinlesenBilanz = item[6].Replace("\"", "").ToLower();
                    if (SaldoEinlesenBilanz.EndsWith("s"))
                    {
                        saldo.EbSaldo = Math.Round(Convert.ToDouble(SaldoEinlesenBilanz.Replace("s", string.Empty)), 2);
                        saldo.EbSoll = Math.Round(saldo.EbSaldo, 2);
                    }
                    else
                    {
                        saldo.EbSaldo = Math.Round((Convert.ToDouble(SaldoEinlesenBilanz.Replace("h", string.Empty)) * -1), 2);
                        saldo.EbHaben = Math.Round((saldo.EbSaldo * -1), 2);
                    }

                    // Movements are read unrounded from columns 7 and 8.
                    saldo.JvkzSoll = Convert.ToDouble(item[7].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(item[8].Replace("\"", ""));

                    if (saldo.EbSaldo != 0)
                    {
                        // Any other preparation mode creates no postings from the trial balance.
                        if (faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            var converterBuchungsSatz = new Buchung();
                            converterBuchungsSatz.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            // An unparsable fiscal-year start skips the whole row, including its
                            // movement postings.
                            if (DateTime.TryParse(converterBuchungsSatz.BUCHUNGSDATUMTAG, out DateTime tag))
                            {
                                converterBuchungsSatz.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, converterBuchungsSatz.BUCHUNGSDATUMTAG);
                                converterBuchungsSatz.KaldenderJahrMonat = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Month.ToString();
                                converterBuchungsSatz.KaldenderJahrJahr = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else continue;

                            converterBuchungsSatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            converterBuchungsSatz.AltKonto = saldo.AltKonto;
                            converterBuchungsSatz.KONTO = saldo.KONTO;
                            converterBuchungsSatz.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                            // Opening balance postings use voucher "SV" and key "7".
                            converterBuchungsSatz.BELEGNR = "SV";

                            converterBuchungsSatz.BUCHUNGSSL = "7";

                            converterBuchungsSatz.BELEGDATUM = converterBuchungsSatz.BUCHUNGSDATUMTAG;
                            converterBuchungsSatz.BETRAG = saldo.EbSaldo;
                            converterBuchungsSatz.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                            // The counter account is chosen by range: up to the last ledger number
                            // the ledger carry-forward account, inside the debtor range the debtor
                            // one, otherwise the creditor one. Example: with ledger up to 9999 and
                            // debtors 10000–69999, account 12000 gets Neu_Skr_Sv_Deb.
                            if (Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten) { converterBuchungsSatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }
                            else if (Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren) { converterBuchungsSatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); }
                            else converterBuchungsSatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            thirdPartyProvidersImport.ListeBuchung.Add(converterBuchungsSatz);
                        }
                    }

                    // The debit movement is posted at the fiscal-year end as a positive amount
                    // against the clearing account.
                    if (saldo.JvkzSoll != 0)
                    {
                        if (faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            var converterBuchungsSatz = new Buchung();
                            converterBuchungsSatz.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                            if (DateTime.TryParse(converterBuchungsSatz.BUCHUNGSDATUMTAG, out DateTime tag))
                            {
                                converterBuchungsSatz.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, converterBuchungsSatz.BUCHUNGSDATUMTAG);
                                converterBuchungsSatz.KaldenderJahrMonat = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Month.ToString();
                                converterBuchungsSatz.KaldenderJahrJahr = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else continue;

                            converterBuchungsSatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            converterBuchungsSatz.AltKonto = saldo.AltKonto;
                            converterBuchungsSatz.KONTO = saldo.KONTO;
                            converterBuchungsSatz.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                            converterBuchungsSatz.BELEGNR = "Saldenvortrag";

                            converterBuchungsSatz.BUCHUNGSSL = "4";

                            converterBuchungsSatz.BELEGDATUM = converterBuchungsSatz.BUCHUNGSDATUMTAG;
                            converterBuchungsSatz.BETRAG = saldo.JvkzSoll;
                            converterBuchungsSatz.BUCHUNGSTEXT = "Saldenvortrag aus Saldenliste";
                            converterBuchungsSatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            thirdPartyProvidersImport.ListeBuchung.Add(converterBuchungsSatz);
                        }
                    }

                    // The credit movement is posted negated, e.g. 80 becomes -80, against the same
                    // clearing account.
                    if (saldo.JvkZHaben != 0)
                    {
                        if (faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            var converterBuchungsSatz = new Buchung();

                            converterBuchungsSatz.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                            if (DateTime.TryParse(converterBuchungsSatz.BUCHUNGSDATUMTAG, out DateTime tag))
                            {
                                converterBuchungsSatz.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, converterBuchungsSatz.BUCHUNGSDATUMTAG);
                                converterBuchungsSatz.KaldenderJahrMonat = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Month.ToString();
                                converterBuchungsSatz.KaldenderJahrJahr = DateTime.Parse(converterBuchungsSatz.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else continue;

                            converterBuchungsSatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            converterBuchungsSatz.AltKonto = saldo.AltKonto;
                            converterBuchungsSatz.KONTO = saldo.KONTO;
                            converterBuchungsSatz.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                            converterBuchungsSatz.BELEGNR = "Saldenvortrag";

                            converterBuchungsSatz.BUCHUNGSSL = "4";

                            converterBuchungsSatz.BELEGDATUM = converterBuchungsSatz.BUCHUNGSDATUMTAG;
                            converterBuchungsSatz.BETRAG = saldo.JvkZHaben * -1;
                            converterBuchungsSatz.BUCHUNGSTEXT = "Saldenvortrag aus Saldenliste";
                            converterBuchungsSatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            thirdPartyProvidersImport.ListeBuchung.Add(converterBuchungsSatz);
                        }
                    }

                }
                catch (Exception ex)
                {
                    // OK moves on to the next row; any other answer ends the method, keeping the
                    // postings already added.
                    if (saldo.ErrorResult(ex, kontenkreisCount).ToString() == "OK") continue;
                    else
                    {
                        return;
                    }
                }
            }
            // Frees the parsed rows; the method rereads the file on every call.
            kontenkreisList.Clear();

            // Sorts the balance lists numerically by account; Saldenliste fills and sorts them
            // again afterwards.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Builds one balance record per trial balance row, dated at the fiscal-year end with the
        /// clearing account as counter account. Parsing matches Buchungen_Saldenliste. The year's
        /// movement is debit minus credit, and the closing balance is the opening balance plus the
        /// movement. Example: opening "100s", debit 50, credit 30 gives EbSaldo 100, JahrBewegung
        /// 20 and EndSaldo 120. Records are split into ledger, debtor and creditor lists by number
        /// range and sorted at the end.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var kontenkreisList = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int kontenkreisCount = 0;

            foreach (var item in kontenkreisList)
            {
                kontenkreisCount++;
                var saldo = new Saldo();

                try
                {
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.AltKonto = item[0].Replace("\"", "");
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                    var splits = saldo.KONTO.Split('.');
                    if (splits.Length > 1)
                    {
                        // The sub account part is dropped here; balances are kept per main
                        // account.
                        saldo.KONTO = splits[0];
                    }

                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    if (saldo.KONTO == "0") continue;
                    // A row whose converted number equals the first ledger number is left out.
                    if (saldo.KONTO == faktoren.Neu_Skr_Von_Sachkonten.ToString()) continue;

                    saldo.BEZEICHNUNG = item[1].Replace("\"", "");

                    // Same "s"/"h" suffix handling as in Buchungen_Saldenliste: the credit side
                    // gives a negative EbSaldo and a positive EbHaben.
                    string SaldoEinlesenBilanz = item[6].Replace("\"", "").ToLower();
                    if (SaldoEinlesenBilanz.EndsWith("s"))
                    {
                        saldo.EbSaldo = Math.Round(Convert.ToDouble(SaldoEinlesenBilanz.Replace("s", string.Empty)), 2);
                        saldo.EbSoll = Math.Round(saldo.EbSaldo, 2);
                    }
                    else
                    {
                        saldo.EbSaldo = Math.Round((Convert.ToDouble(SaldoEinlesenBilanz.Replace("h", string.Empty)) * -1), 2);
                        saldo.EbHaben = Math.Round((saldo.EbSaldo * -1), 2);
                    }

                    saldo.JvkzSoll = Convert.ToDouble(item[7].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(item[8].Replace("\"", ""));

                    // Rounded to two decimals so the sum below does not carry floating-point
                    // residue.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // SaldoLetzterMonat receives both movements together with faktoren.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);
                    // Rows with no opening balance, no movement and no closing balance are not
                    // listed.
                    if (saldo.EbSaldo == 0 && saldo.JvkzSoll == 0 && saldo.JvkZHaben == 0 && saldo.EndSaldo == 0) continue;

                    //Saldenlisten
                    if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        // Any number below the start of the debtor range counts as a ledger
                        // account.
                        saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // Numbers above the ledger range and below the creditor range are debtors.
                        saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        // Everything else, including every number from the creditor range start
                        // upwards, is listed as a creditor.
                        saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }

                }
                catch (Exception ex)
                {
                    if (saldo.ErrorResult(ex, kontenkreisCount).ToString() == "OK") continue;
                    else
                    {
                        return;
                    }
                }
            }
            kontenkreisList.Clear();

            // The lists are sorted numerically by account number after all rows have been added.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
