/*
 * Converts one bookkeeping export folder into the converter's shared import object: a company
 * master sheet, a booking list and a trial balance, all semicolon-separated text, plus an
 * index.xml that names their columns. CanConvert and MandantenstammAusWirtschaftsjahr run on the
 * raw folder, while DatenEinlesen drives the actual import. DatenEinlesen first fills the two
 * column dictionaries from index.xml, because every CSV reader below looks its fields up by name
 * in those dictionaries. Saldenliste then always builds the account master and balance lists, and
 * afterwards either Buchungen plus Einzelbuchungen or Buchungen_Saldenliste adds postings to
 * ListeBuchung. All results go into the ThirdPartyProvidersImport passed in, and rejected accounts
 * go into static hint lists on that type.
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
    /// Provider for one export format. Apart from the two settable flags and the encoding, all
    /// interface properties return fixed answers, and the real work happens in the import methods
    /// at the end of the class.
    /// </summary>
    public class WisoSparbuch : IThirdPartyProvider
    {
        #region Implements Interface

        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }

        public bool Automatically { get; set; }

        #region Features
        /// <summary>
        /// Settable only. Buchungen_Saldenliste writes booking circle 0 on every posting whatever
        /// this flag holds.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// The chk_ pairs are constants. Bookings, debtors, financial accounting, creditors, ledger
        /// accounts and balance lists are enabled and checked. The client master is checked but not
        /// enabled, and fixed assets and open-item lists are neither enabled nor checked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }

        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }

        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }

        public bool chk_OpListen_Checked
        {
            get { return false; }
        }

        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Enabled
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// This is the only feature flag with a setter, and it defaults to true.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }
        #endregion

        #region ZeichenErsetzen

        /// <summary>
        /// Every prefix option reports off, and both prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        #endregion


        /// <summary>
        /// object.ToString on this unoverridden class yields the full type name. Callers split it
        /// on '.' and take the last part:
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.WisoSparbuch" becomes
        /// "WisoSparbuch".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Returns true only when the paths contain, by case-insensitive substring match on the
        /// file name, a master sheet, a booking list and a trial balance. One file name may satisfy
        /// several tests. An empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var firmenstammblatt = "firmenstammblatt";
            var buchungen = "buchungsliste";
            var salden = "susaliste";

            bool bFilefirmenstammblatt = false;
            bool bFilebuchungen = false;
            bool bFilesaldenliste = false;

            foreach (string path in FremdanbieterInfos)
            {
                // FileInfo is used only to get the bare file name, so only the name matters and
                // the file need not exist.
                var file = new FileInfo(path);

                if (file.Name.ToLower().Contains(firmenstammblatt))
                {
                    bFilefirmenstammblatt = true;
                }
                if (file.Name.ToLower().Contains(buchungen))
                {
                    bFilebuchungen = true;
                }
                if (file.Name.ToLower().Contains(salden))
                {
                    bFilesaldenliste = true;
                }
            }
            return (bFilefirmenstammblatt & bFilebuchungen & bFilesaldenliste);
        }

        /// <summary>
        /// Builds a new one-element list on every call. SetControls compares against this list.
        /// </summary>
        public System.Collections.Generic.List<string> EmbeddedProvider()
        {
            System.Collections.Generic.List<string> vs = new System.Collections.Generic.List<string>();
            vs.Add("Wiso Sparbuch");
            return vs;
        }

        /// <summary>
        /// Returns true only when ProviderName equals the single embedded name exactly. The
        /// comparison is ordinal and case-sensitive, and null gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            foreach (string vs in EmbeddedProvider())
            {
                if (vs == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Windows-1252 code page, used by the three CSV readers below. The master sheet in
        /// MandantenstammAusWirtschaftsjahr is read with Encoding.Default instead.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. In manual mode, analyse checks
        /// the folder first and sets Result on the record. In any other mode the check is bypassed.
        /// The fields are then filled from the single master sheet, and finally any
        /// dtb_mandant2.csv found under the path is handed to MandantenstammGespeichert.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListeMandanten = new List<Mandantenstamm>();

            FileInfo file;
            string path;
            List<string> AllLines = new List<string>();
            Mandantenstamm mandanten = new Mandantenstamm();
            // Only the exact string "manuell" triggers the check. Any other value, including null,
            // counts as automatic detection.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandanten);
            }
            else
                mandanten.Result = true;

            List<string> mandantDateien;
            // A failed check returns at once with an empty client number only when ErrorResult
            // answers "OK". With any other answer the record keeps Result false and still goes
            // through the dtb_mandant2.csv step at the end.
            if (!mandanten.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandanten.Mandantennummer = string.Empty;
                    ListeMandanten.Add(mandanten);
                    return ListeMandanten;
                }
            }
            else
            {
                List<string> result = new List<string>();
                result = Directory.EnumerateFiles(PathZeitraum, "*firmenstammblatt*.txt".ToLower(), SearchOption.AllDirectories).ToList();
                // More than one master sheet below the path means the folder holds several years
                // or companies. Error_AnzahlJahre_Result is called with the count and the short
                // class name, and the record comes back with Result false and an empty client
                // number.
                if (result.Count > 1)
                {
                    var Jahre = mandanten.Error_AnzahlJahre_Result(result.Count, this.NameDerKlasse.Split('.').Last()).ToString();
                    result.Clear();
                    mandanten.Mandantennummer = String.Empty;
                    mandanten.Result = false;
                    ListeMandanten.Add(mandanten);
                    return ListeMandanten;
                }

                try
                {
                    // At this point the folder holds at most one master sheet. If it holds none,
                    // the loop does nothing and the record keeps its default field values.
                    foreach (string line in Directory.EnumerateFiles(PathZeitraum, "*firmenstammblatt*.txt".ToLower(), SearchOption.AllDirectories))
                    {
                        file = new FileInfo(line);
                        path = file.FullName;

                        try
                        {
                            AllLines = File.ReadAllLines(path, Encoding.Default).ToList();
                            for (int x = 1; x < AllLines.Count; x++)
                            {
                                string[] ArrayCsv = AllLines[x].Split(';');

                                // Column 1 becomes Name1 and column 0 becomes Name2. The short
                                // name copies Name1. Each field has its double quotes removed
                                // after the plain Split on ';'.
                                mandanten.Name1 = ArrayCsv[1].Replace("\"", "");
                                mandanten.Name2 = ArrayCsv[0].Replace("\"", "");
                                mandanten.Kurzbezeichnung = mandanten.Name1;
                                mandanten.Strasse = ArrayCsv[2].Replace("\"", "");
                                mandanten.Plz = ArrayCsv[3].Replace("\"", "");
                                mandanten.Ort = ArrayCsv[4].Replace("\"", "");
                                mandanten.Telefon1 = ArrayCsv[6].Replace("\"", "");
                                mandanten.Hauswaehrung = ArrayCsv[7].Replace("\"", "");
                                // Only this exact text, compared case-insensitively, sets
                                // VersteuerungsArt to "ist". Any other value leaves whatever
                                // default Mandantenstamm carries.
                                if (ArrayCsv[8].Replace("\"", "").ToLower().Equals("einnahmenüberschussrechnung"))
                                {
                                    mandanten.VersteuerungsArt = "ist";
                                }
                                // Removes the letter prefixes and round-trips the number through
                                // UInt32, which drops leading zeros: "SKR03" becomes 3 and then
                                // "3". A leftover that is not numeric throws a FormatException.
                                // The catch below shows it, and SkrArt, PathOriginalFibu and
                                // Provider then stay unset.
                                mandanten.SKR = Convert.ToUInt32(ArrayCsv[9].Replace("\"", "").Replace("EKR", "")
                                    .Replace("SKR", "")).ToString();
                                mandanten.SkrArt = "angeliefert";
                                // The directory of the master sheet is kept as the location of the
                                // original books.
                                mandanten.PathOriginalFibu = file.DirectoryName;
                                mandanten.Provider = this.NameDerKlasse.Split('.').Last();

                            }
                        }
                        catch (Exception ex)
                        {
                            // Read errors are only shown as an information box and are not
                            // rethrown. The method still returns the partly filled record.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }

            // Runs on every path that did not return early, including after a failed manual check.
            // The record and all matching files anywhere under PathZeitraum go to
            // MandantenstammGespeichert.
            mandantDateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (mandantDateien.Count > 0)
            {
                mandanten.MandantenstammGespeichert(mandanten, mandantDateien);
            }

            ListeMandanten.Add(mandanten);
            return ListeMandanten;
        }

        /// <summary>
        /// Picks the booking list and trial balance from all .txt files under Path_Import, searched
        /// recursively. If several files match, the last one enumerated wins. Because of the
        /// else-if, a name containing both substrings counts only as a booking list. A path stays
        /// empty when its Chk_ flag is off, and the matching step is then skipped.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string path_buchungen = string.Empty;
            string path_saldenlisten = string.Empty;

            foreach (string line in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                file = new FileInfo(line);
                var Dateiname = file.Name.ToLower();

                if (Dateiname.Contains("buchungsliste"))
                {
                    if (faktoren.Chk_Buchungen)
                        path_buchungen = file.FullName;
                }

                else if (Dateiname.Contains("susaliste"))
                {
                    if (faktoren.Chk_Saldenlisten)
                        path_saldenlisten = file.FullName;
                }
            }

            // Must run before any reader. Every reader fetches its columns by name from
            // Dict_Buchungen or Dict_Saldenliste. If the dictionaries stay empty, each reader
            // skips every line at its account-number lookup.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Runs whenever a trial balance was found, in either posting mode, so the master
            // accounts and balances are always built.
            if (!string.IsNullOrEmpty(path_saldenlisten))
            {
                Saldenliste(path_saldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Mode 0 builds postings from the booking list and mode 1 derives them from the trial
            // balance. Any other value adds no postings. Mode 1 also needs Chk_Saldenlisten,
            // because only that flag sets path_saldenlisten.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_buchungen))
                {
                    Buchungen(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_saldenlisten))
                {
                    Buchungen_Saldenliste(path_saldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
        }

        /// <summary>
        /// Rebuilds both column dictionaries from the first index.xml found below Path_Import. For
        /// each Table whose URL contains the booking-list or trial-balance substring, the
        /// VariableLength children are numbered in document order from 0. That number is the CSV
        /// column index. If the children are Buchungsnummer, Konto and Gegenkonto, they map to 0, 1
        /// and 2.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            var indexxml = "index.xml";
            List<string> AllDirectories = new List<string>();
            AllDirectories = Directory.EnumerateFiles(faktoren.Path_Import, indexxml.ToLower(), SearchOption.AllDirectories).ToList();

            if (AllDirectories.Count > 0)
            {
                // DirectoryInfo wraps the file path here, and FullName is that file path.
                // Path.Combine with a single argument returns it unchanged. If no index.xml exists
                // at all, the outer if is skipped without a message and both dictionaries stay
                // empty.
                DirectoryInfo di = new DirectoryInfo(AllDirectories.First());
                if (File.Exists(System.IO.Path.Combine(di.FullName)))
                {
                    XmlDocument doc = new XmlDocument();
                    // With no resolver, Load does not fetch external DTDs or entities referenced
                    // in the file.
                    doc.XmlResolver = null;
                    try
                    {
                        doc.Load(Path.Combine(di.FullName));

                        // Matches Table elements at any depth below any Media element, so the
                        // index nesting need not be exact.
                        XmlNodeList nodes = doc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode node in nodes)
                        {
                            // The URL is compared case-insensitively by substring, so a table file
                            // named, for example, "Buchungsliste_2.txt" also matches.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungsliste"))
                            {
                                var child = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int nr = 0;
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        // A child without a Name element is skipped before the
                                        // counter moves, so it takes no column position. A
                                        // duplicate name keeps its first position but still
                                        // advances the counter.
                                        try
                                        { datenfeld.Feld = item.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, nr);
                                        }
                                        nr = nr += 1;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susaliste"))
                            {
                                var child = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int nr = 0;
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        { datenfeld.Feld = item.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, nr);
                                        }
                                        nr = nr += 1;
                                    }
                                }
                                catch (Exception)
                                { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After the message both dictionaries are emptied, so each reader skips
                        // every line at its account-number lookup.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine
                                                                                       + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                    }
                }
                else
                {
                    // Reached only when the first index.xml match no longer exists as a file.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                AllDirectories.Clear();
            }
        }

        /// <summary>
        /// Reads the booking list line by line after the header. For each line it maps the account
        /// and counter account, signs the amount, sets the posting key and collects a Buchung. The
        /// list goes to Einzelbuchungen only after all lines have been read. openCount is the
        /// 1-based data line number that ErrorResult receives.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader value;
            List<Buchung> ListeBuchungen = new List<Buchung>();
            List<string> AllLines = File.ReadLines(path, encoding).ToList();

            int openCount = 0;
            foreach (string line in AllLines.Skip(1))
            {
                Buchung buchungen = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                openCount += 1;
                String[] ArrayCsv;
                try
                {
                    // Each line is parsed on its own with quote handling. If that throws, for
                    // example on a stray quote, the line is parsed again with quotes treated as
                    // plain characters, and the Replace calls below strip them. An exception in
                    // the second parse is not caught here.
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader = new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = true;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }
                catch (Exception ex)
                {
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader = new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = false;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }

                if (!string.IsNullOrEmpty(line))
                {
                    try
                    {
                        int nr;
                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // Rows that share a Buchungsnummer form one split booking, because
                        // Einzelbuchungen groups on SortNumber. For one specific ZalvoVo value,
                        // BELEGNR2 gets the number as well.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out nr))
                        {
                            buchungen.Buchungssatznummer = ArrayCsv[nr].Replace("\"", "");
                            buchungen.SortNumber = buchungen.Buchungssatznummer;
                            if (faktoren.ZalvoVo.ToLower() == "addison")
                            {
                                buchungen.BELEGNR2 = buchungen.SortNumber;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out nr))
                        {
                            buchungen.AltKonto = ArrayCsv[nr].Replace("\"", "");
                            // Normalises numeric account text through double, so "0001200" becomes
                            // "1200". Text that is not numeric is kept as it is.
                            if (double.TryParse(buchungen.AltKonto, out double outAltKonto))
                            {
                                buchungen.AltKonto = outAltKonto.ToString();
                            }

                            // Numeric accounts are checked against the old chart's skip list in
                            // their Int64 form, and other accounts as plain text. A skipped
                            // account drops the whole line without a hint entry.
                            if (double.TryParse(buchungen.AltKonto, out double zahl) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungen.AltKonto).ToString()) : kontenrahmen_Alt.SkipKonto_Check(buchungen.AltKonto))
                            {
                                continue;
                            }
                            // Ermitteln_Konto maps the old account into the new chart. When it
                            // sets Abgelehnt, the line goes into the static hint list shared by
                            // all imports and is not posted.
                            buchungen.KONTO = buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchungen.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                                continue;
                            }
                        }
                        else
                            continue;

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out nr))
                        {
                            // Normalised the same way as the account. A rejected counter account
                            // also sends the line to the hint list.
                            buchungen.AltGegenkonto = ArrayCsv[nr].Replace("\"", "");
                            if (double.TryParse(buchungen.AltGegenkonto, out double outAltGegenKonto))
                            {
                                buchungen.AltGegenkonto = outAltGegenKonto.ToString();
                            }

                            buchungen.GEGENKONTO = buchungen.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchungen.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out nr))
                        {
                            buchungen.BETRAG = Convert.ToDouble(ArrayCsv[nr].Replace("\"", ""));
                            if (buchungen.BETRAG == 0)
                                continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out nr))
                        {
                            buchungen.BetragVorzeichen = ArrayCsv[nr].Replace("\"", "");
                            // Only "H" negates the amount, so 100 with "H" becomes -100. Any other
                            // marker leaves the amount positive.
                            if (buchungen.BetragVorzeichen == "H")
                            {
                                buchungen.BETRAG = buchungen.BETRAG * -1;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out nr))
                        {
                            buchungen.BELEGNR = ArrayCsv[nr].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out nr))
                        {
                            buchungen.BELEGDATUM = ArrayCsv[nr].Replace("\"", "");
                            // The date is parsed with the current culture and passed to
                            // BelegdatumsPruefung_mit_BuchungsdatumTag together with faktoren. The
                            // document date also becomes the booking day, and its calendar month
                            // and year are stored. A document date in March gives WjMonat 3 and
                            // KaldenderJahrMonat "3".
                            buchungen.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungen.BELEGDATUM), faktoren);

                            buchungen.BUCHUNGSDATUMTAG = buchungen.BELEGDATUM;
                            buchungen.WjMonat = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Month;
                            buchungen.KaldenderJahrJahr = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Year.ToString();
                            buchungen.KaldenderJahrMonat = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Month.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out nr))
                        {
                            // Semicolons become '-', so the posting text holds no delimiter of
                            // this semicolon-separated format.
                            buchungen.BUCHUNGSTEXT = ArrayCsv[nr].Replace("\"", "").Replace(";", "-");
                        }

                        // Both old numbers must be numeric here. A non-numeric account throws, and
                        // the catch below handles it. Einzelbuchungen later reads TypKonto to find
                        // personal accounts.
                        buchungen.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchungen.AltKonto), faktoren);
                        buchungen.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchungen.AltGegenkonto), faktoren);

                        // A line touching any of the three carry-forward accounts, on either side,
                        // gets key "7" and keeps its amount as BetragSaldovortrag. Every other
                        // line gets key "4". Buchungen_Saldenliste uses the same two keys for its
                        // opening and monthly lines.
                        if ((Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Sach) || (Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach))
                        {
                            buchungen.BUCHUNGSSL = "7";
                            buchungen.BetragSaldovortrag = buchungen.BETRAG;
                        }

                        else if ((Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Deb) || (Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb))
                        {
                            buchungen.BUCHUNGSSL = "7";
                            buchungen.BetragSaldovortrag = buchungen.BETRAG;
                        }

                        else if ((Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Kred) || (Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred))
                        {
                            buchungen.BUCHUNGSSL = "7";
                            buchungen.BetragSaldovortrag = buchungen.BETRAG;
                        }
                        else
                            buchungen.BUCHUNGSSL = "4";

                        ListeBuchungen.Add(buchungen);
                    }
                    catch (Exception ex)
                    {
                        // When ErrorResult answers "OK", the line is skipped. Any other answer
                        // leaves the method before Einzelbuchungen runs, so nothing from this file
                        // reaches ListeBuchung.
                        if (buchungen.ErrorResult(ex, openCount).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                            return;
                    }
                }
            }

            AllLines.Clear();
            Einzelbuchungen(ListeBuchungen, faktoren, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Turns the collected rows into postings grouped by booking number. GroupBy keeps the
        /// order of first occurrence. A group of one or two rows contributes only its first row,
        /// which carries both account and counter account. Larger groups are treated as split
        /// bookings led by the row with the largest absolute amount.
        /// </summary>
        private void Einzelbuchungen(List<Buchung> buchungsliste, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung buchungen = new Buchung();

            foreach (var Group in buchungsliste.GroupBy(position => position.SortNumber).Select(Group => Group))
            {
                buchungen = new Buchung();
                var AnzahlDatensaetze = Group.Count();
                switch (AnzahlDatensaetze)
                {
                    case 1:
                        buchungen = Group.First();
                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                        break;

                    case 2:
                        buchungen = Group.First();
                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                        break;

                    default:
                        List<Buchung> ListGroup = new List<Buchung>();
                        foreach (var item in Group)
                        {
                            ListGroup.Add(item);
                        }

                        // OrderByDescending is stable, so rows with equal absolute amounts keep
                        // their file order.
                        ListGroup = ListGroup.OrderByDescending(maxBetrag => Math.Abs(maxBetrag.BETRAG)).ToList();

                        // When the leading row is on a debtor or creditor account, it is posted
                        // with an empty counter account and becomes the counter account of every
                        // other row. Example: rows -119 on 10001, 100 on 4000 and 19 on 1700 give
                        // 10001 without a counter account, then 4000 and 1700, each against 10001.
                        int PersonenkontoIstKonto = 0;
                        string PersonenkontoGegenkonto = "";
                        for (int i = 0; i < ListGroup.Count; i++)
                        {
                            if (i == 0)
                            {
                                buchungen = new Buchung(ListGroup[i]);
                                if (buchungen.TypKonto == "D" ||
                                    buchungen.TypKonto == "K")
                                {
                                    PersonenkontoGegenkonto = buchungen.KONTO;
                                    buchungen.GEGENKONTO = "";
                                    buchungen.UKONTO_GKONTO = "";
                                    PersonenkontoIstKonto = 1;
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                                }
                                else
                                {
                                    PersonenkontoGegenkonto = buchungen.KONTO;
                                    PersonenkontoIstKonto = 0;
                                }
                            }

                            else if (i > 0)
                            {
                                buchungen = new Buchung(ListGroup[i]);
                                if (PersonenkontoIstKonto == 1)
                                {
                                    buchungen.GEGENKONTO = PersonenkontoGegenkonto;
                                }
                                thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Derives postings from the trial balance instead of single entries. Each row can yield up
        /// to three postings. The first is the opening balance with key "7" against a carry-forward
        /// account chosen by account range. The other two are the debit total and the credit total
        /// with key "4" against the clearing account. Postings go straight into ListeBuchung, so a
        /// stop after an error keeps those already added. BuchungskreisNummer stays 0.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader value;
            List<string> AllLines = File.ReadLines(path, encoding).ToList();

            int openCount = 0;
            foreach (string line in AllLines.Skip(1))
            {
                Saldo Saldenliste = new Saldo();

                Buchung buchungen = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                int BuchungskreisNummer = 0;
                string AltKonto = string.Empty;
                string Konto = string.Empty;
                string UKonto = string.Empty;

                openCount += 1;
                String[] ArrayCsv;
                try
                {
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader = new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = true;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }
                catch (Exception ex)
                {
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader =
                        new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = false;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }

                if (!string.IsNullOrEmpty(line))
                {
                    try
                    {
                        int nr;

                        // Mapping and rejection work as in Buchungen, but on the KontoNummer
                        // column.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontoNummer", out nr))
                        {
                            buchungen.AltKonto = ArrayCsv[nr].Replace("\"", string.Empty);
                            if (double.TryParse(buchungen.AltKonto, out double outAltKonto))
                            {
                                buchungen.AltKonto = outAltKonto.ToString();
                            }

                            if (double.TryParse(buchungen.AltKonto, out double outSkipKonto) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungen.AltKonto).ToString()) : kontenrahmen_Alt.SkipKonto_Check(buchungen.AltKonto))
                            {
                                continue;
                            }

                            buchungen.KONTO = buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchungen.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                                continue;
                            }
                            // Kept in locals because buchungen is replaced by a fresh Buchung
                            // before each posting below.
                            AltKonto = buchungen.AltKonto;
                            Konto = buchungen.KONTO;
                            UKonto = buchungen.UKONTO_KONTO;

                            // Rows for the three carry-forward accounts themselves produce no
                            // postings.
                            if (buchungen.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                                buchungen.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                                buchungen.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            {
                                continue;
                            }
                        }
                        else
                            continue;

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoSoll", out nr))
                        {
                            // The euro sign and quotes are removed before the culture-dependent
                            // parse. A missing column leaves the value at the Saldo default.
                            Saldenliste.EbSoll = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoHaben", out nr))
                        {
                            Saldenliste.EbHaben = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        // Rounded to cents: debit 1500.00 and credit 250.25 give 1249.75. A
                        // balance of exactly zero creates no opening posting.
                        Saldenliste.EbSaldo = Math.Round((Saldenliste.EbSoll - Saldenliste.EbHaben), 2);

                        if (Saldenliste.EbSaldo != 0)
                        {
                            buchungen = new Buchung();
                            unterkonto = new Unterkonto();

                            buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungen.BUCHUNGSKREIS = BuchungskreisNummer;
                            buchungen.BUCHUNGSSL = "7";
                            buchungen.AltKonto = AltKonto;
                            buchungen.KONTO = Konto;
                            buchungen.UKONTO_KONTO = UKonto;
                            // Chooses the carry-forward account by scaling the old number. Old
                            // times Multiplikator_Sachkonten up to the ledger end gives the ledger
                            // carry-forward. Otherwise old times Multiplikator_Personenkonten
                            // inside the debtor range gives the debtor carry-forward, and anything
                            // else the creditor one. Example: old 12345 times 10 gives 123450,
                            // which is a debtor in a range of 100000 to 699999.
                            if (Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                                buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            buchungen.BETRAG = Saldenliste.EbSaldo;
                            // Opening balances always fall in month 1. The date comes from
                            // BuchungsMonat and makes a round trip through the culture's short
                            // date format, and its calendar month and year are stored. The
                            // document number takes the form "<new account>_1".
                            buchungen.WjMonat = 1;
                            buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat))
                                .ToShortDateString();
                            buchungen.KaldenderJahrMonat = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Month.ToString();
                            buchungen.KaldenderJahrJahr = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Year.ToString();
                            buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                            buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat;
                            buchungen.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeSoll", out nr))
                        {
                            Saldenliste.JvkzSoll = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        if (Saldenliste.JvkzSoll != 0)
                        {
                            buchungen = new Buchung();
                            unterkonto = new Unterkonto();

                            buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungen.BUCHUNGSKREIS = BuchungskreisNummer;
                            buchungen.BUCHUNGSSL = "4";
                            buchungen.AltKonto = AltKonto;
                            buchungen.KONTO = Konto;
                            buchungen.UKONTO_KONTO = UKonto;
                            buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungen.BETRAG = Saldenliste.JvkzSoll;
                            // The month comes from Saldo_LetzterMonat_WjMonat, fed with the
                            // WjMonat of the freshly created Buchung and faktoren.
                            buchungen.WjMonat = Saldenliste.Saldo_LetzterMonat_WjMonat(buchungen.WjMonat, faktoren);
                            buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat))
                                .ToShortDateString();
                            buchungen.KaldenderJahrMonat = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Month.ToString();
                            buchungen.KaldenderJahrJahr = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Year.ToString();
                            buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                            // The document number joins the new account and the month, so the
                            // debit and credit lines of one account and month share it.
                            buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat;
                            buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeHaben", out nr))
                        {
                            Saldenliste.JvkZHaben = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        if (Saldenliste.JvkZHaben != 0)
                        {
                            buchungen = new Buchung();
                            unterkonto = new Unterkonto();

                            buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungen.BUCHUNGSKREIS = BuchungskreisNummer;
                            buchungen.BUCHUNGSSL = "4";
                            buchungen.AltKonto = AltKonto;
                            buchungen.KONTO = Konto;
                            buchungen.UKONTO_KONTO = UKonto;
                            buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Credit totals are posted negative: a credit total of 300 becomes
                            // -300 against the clearing account.
                            buchungen.BETRAG = Saldenliste.JvkZHaben * -1;
                            buchungen.WjMonat = Saldenliste.Saldo_LetzterMonat_WjMonat(buchungen.WjMonat, faktoren);
                            buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat))
                                .ToShortDateString();
                            buchungen.KaldenderJahrMonat = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Month.ToString();
                            buchungen.KaldenderJahrJahr = (DateTime.Parse(buchungen.BUCHUNGSDATUMTAG)).Year.ToString();
                            buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                            buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat;
                            buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                        }
                    }
                    catch (Exception ex)
                    {
                        // On a stop, the postings already added to ListeBuchung remain there.
                        if (buchungen.ErrorResult(ex, openCount).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                            return;
                    }
                }
            }
            AllLines.Clear();
        }

        /// <summary>
        /// Builds the account master and balance records from the trial balance. Each row is mapped
        /// to a new number, and a dotted "account.sub" result is split into main account and
        /// sub-account. The row is then classified by its new number as ledger, debtor or creditor,
        /// and a master record plus a Saldo go into the matching lists. At the end the ledger
        /// accounts and sub-accounts are sorted numerically.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader value;
            List<string> AllLines = File.ReadLines(path, encoding).ToList();

            int openCount = 0;
            foreach (string line in AllLines.Skip(1))
            {
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                Saldo Saldenliste = new Saldo();

                openCount += 1;
                String[] ArrayCsv;
                try
                {
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader =
                        new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = true;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }
                catch (Exception ex)
                {
                    value = new StringReader(line);
                    Microsoft.VisualBasic.FileIO.TextFieldParser Reader =
                        new Microsoft.VisualBasic.FileIO.TextFieldParser(value);
                    Reader.Delimiters = new string[] { ";" };
                    Reader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    Reader.HasFieldsEnclosedInQuotes = false;
                    ArrayCsv = Reader.ReadFields();
                    Reader.Dispose();
                    value.Dispose();
                    value = null;
                }

                if (!string.IsNullOrEmpty(line))
                {
                    try
                    {
                        // Every master and balance record of this run is dated to the start of the
                        // fiscal year from faktoren.
                        Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.BUCHUNGSDATUMTAG = Sachkonto.BUCHUNGSDATUMTAG;
                        personenkonto.MANDANT = Sachkonto.MANDANT;
                        Saldenliste.BUCHUNGSDATUMTAG = Sachkonto.BUCHUNGSDATUMTAG;
                        Saldenliste.MANDANT = Sachkonto.MANDANT;

                        int nr;

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontoNummer", out nr))
                        {
                            Sachkonto.AltKonto = ArrayCsv[nr].Replace("\"", "");
                            if (double.TryParse(Sachkonto.AltKonto, out double outAltKonto))
                            {
                                Sachkonto.AltKonto = outAltKonto.ToString();
                            }
                            // A result that is not numeric is listed as rejected when no chart
                            // change is active. With a chart change active, the row is skipped
                            // without an entry.
                            Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                            if (!double.TryParse(Sachkonto.KONTO, out double zahl))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    Sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(Sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        else
                            continue;

                        // Once the index lists KontenName, the name is taken from that column,
                        // and the description copies it.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontenName", out nr))
                        {
                            Sachkonto.KURZBEZ = ArrayCsv[nr].Replace("\"", "");
                            Sachkonto.BEZEICHNUNG = Sachkonto.KURZBEZ;
                        }

                        // A mapped number such as "4400.1" becomes main account "4400", and
                        // sub-account "1" is built with the row's name. The name is then cleared
                        // on the main account, so it belongs to the sub-account only.
                        var Konto = Sachkonto.KONTO.Split('.');
                        if (Konto.Length > 1)
                        {
                            Sachkonto.KONTO = Konto[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Konto[1], Sachkonto.BEZEICHNUNG, Konto[0]);
                            Sachkonto.KURZBEZ = "";
                            Sachkonto.BEZEICHNUNG = "";
                        }

                        if (double.TryParse(Sachkonto.KONTO, out double outSachkonto))
                        {
                            // Only numeric numbers reach Sachkonto_Nummern_Erweitern. Others
                            // follow the same rejection rule as above.
                            Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                Sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(Sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoSoll",
                            out nr))
                        {
                            Saldenliste.EbSoll = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoHaben",
                            out nr))
                        {
                            Saldenliste.EbHaben = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        // Rounded to cents, as in Buchungen_Saldenliste.
                        Saldenliste.EbSaldo = Math.Round((Saldenliste.EbSoll - Saldenliste.EbHaben), 2);

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeSoll",
                            out nr))
                        {
                            Saldenliste.JvkzSoll = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeHaben",
                            out nr))
                        {
                            Saldenliste.JvkZHaben = Convert.ToDouble(ArrayCsv[nr].Replace("\"", "").Replace("€", ""));
                        }

                        // Receives both year totals before the yearly movement is computed.
                        Saldenliste.SaldoLetzterMonat(Saldenliste.JvkzSoll, Saldenliste.JvkZHaben, faktoren);

                        // Example: an opening balance of 1000, debit 400 and credit 150 give a
                        // movement of 250 and an end balance of 1250.
                        Saldenliste.JahrBewegung = Math.Round((Saldenliste.JvkzSoll - Saldenliste.JvkZHaben), 2);
                        Saldenliste.EndSaldo = Math.Round((Saldenliste.EbSaldo + Saldenliste.JahrBewegung), 2);

                        // Classification uses the new main number. Below the debtor start means
                        // ledger. Above the ledger end and below the creditor start means debtor.
                        // Everything else goes down the creditor branch.
                        if (Convert.ToInt64(Sachkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            Sachkonto.TypKonto = "S";
                            Saldenliste.AltKonto = Sachkonto.AltKonto;
                            Saldenliste.TypKonto = Sachkonto.TypKonto;
                            Saldenliste.KONTO = Sachkonto.KONTO;
                            Saldenliste.BEZEICHNUNG = Sachkonto.KURZBEZ;
                            Saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto; ;

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);
                            // The sub-account is stored only when SATZARTUKTO reads "UK".
                            if (unterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldenliste);
                        }
                        else if (Convert.ToInt64(Sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(Sachkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            personenkonto.AltKonto = Sachkonto.AltKonto;
                            if (double.TryParse(personenkonto.AltKonto, out double outPersonenkonto))
                            {
                                personenkonto.AltKonto = outPersonenkonto.ToString();
                            }
                            // Personal accounts are mapped again from the old number with the
                            // personal-account converter and then scaled when the multiplier
                            // exceeds 1. Old 12345 with multiplier 10 gives 123450.
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // A number outside the debtor range opens Error_Multiplizieren. OK
                            // lists the account and skips the row. Any other answer ends the
                            // method before the final sorting.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                                Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }

                            // The name of a personal account always comes from column 6, whatever
                            // the index says.
                            personenkonto.KURZBEZ = ArrayCsv[6].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = ArrayCsv[6].Replace("\"", "");
                            personenkonto.TypKonto = "D";
                            Saldenliste.AltKonto = personenkonto.AltKonto;
                            Saldenliste.TypKonto = personenkonto.TypKonto;
                            Saldenliste.KONTO = personenkonto.KONTO;
                            Saldenliste.BEZEICHNUNG = personenkonto.BEZEICHNUNG;
                            Saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto; ;

                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldenliste);
                        }
                        else
                        {
                            personenkonto.AltKonto = Sachkonto.AltKonto;
                            if (double.TryParse(personenkonto.AltKonto, out double outPersonenkonto))
                            {
                                personenkonto.AltKonto = outPersonenkonto.ToString();
                            }
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // Same range check against the creditor range. Any answer other than
                            // OK ends the whole read.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                                Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }

                            personenkonto.KURZBEZ = ArrayCsv[6].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = ArrayCsv[6].Replace("\"", "");
                            personenkonto.TypKonto = "K";
                            Saldenliste.AltKonto = personenkonto.AltKonto;
                            Saldenliste.TypKonto = personenkonto.TypKonto;
                            Saldenliste.KONTO = personenkonto.KONTO;
                            Saldenliste.BEZEICHNUNG = personenkonto.BEZEICHNUNG;
                            Saldenliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto; ;

                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldenliste);
                        }
                    }
                    catch (Exception ex)
                    {
                        // On a stop the rows already added stay in the lists, but the sorting
                        // below does not run.
                        if (Saldenliste.ErrorResult(ex, openCount).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                            return;
                    }
                }
            }
            AllLines.Clear();

            // Sorts the ledger accounts numerically by their new number. A non-numeric KONTO would
            // throw here, outside any catch.
            var SortList = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = SortList.ToList();
            thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            try
            {
                // A sub-account number that is not numeric makes the sort throw. The message is
                // shown, and the list keeps its previous order.
                var SortListUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = SortListUnterkonten.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        #endregion
    }
}
