/*
 * Recognises a Unit4 Coda export by an index.xml lying next to a unit4coda.txt, reads the client's
 * name and location from index.xml, and turns the semicolon-separated export_ file into bookings
 * and account master records. DatenEinlesen drives the import. It locates the export file, then
 * DatenfelderErmitteln maps the column names in index.xml to positions in Dict_Buchungen.
 * Verdichtungskonten collects into kontenrahmen_Alt.dictSkipkonten the accounts that stand two
 * columns left of a D or K subaccount. Buchungssaetze then reads the same file again into
 * ListeBuchung and ListeStammSachkonten. Both readers look every column up in that map, so they
 * only work after it has been built; the fixed properties tell the host which import options this
 * provider offers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.Linq;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    #region INTERFACE
    #region Variablen
    internal class Unit4Coda : IThirdPartyProvider
    #endregion
    {
        #region Variablen
        /// <summary>
        /// Matches Buchungssaetze, which posts every booking against
        /// faktoren.Neu_Skr_VerrechnungsKonto as its counter account.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        public bool chk_Anlagenbuchhaltung_Enabled => false;

        public bool chk_Anlagenbuchhaltung_Checked => false;

        /// <summary>
        /// Among the chk_ flags only Buchungen, Finanzbuchhaltung and Sachkonten are both enabled
        /// and checked; Mandant is checked while its Enabled flag is false.
        /// </summary>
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

        public bool skipKonten_Standard => false;

        /// <summary>
        /// The prefix options are all switched off, and both prefix values are fixed at 0.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// ToString is not overridden, so this yields the full type name; callers take the part
        /// after the last dot, "Unit4Coda", as the provider name.
        /// </summary>
        public string NameDerKlasse => this.ToString();
        #endregion

        #region Methoden
        /// <summary>
        /// Compares only the lowercased file names, so "Index.XML" in any folder counts. Both names
        /// must occur: a list holding just index.xml gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string getPath1 = "index.xml";
            string getPath2 = "unit4coda.txt";

            bool eins = false;
            bool zwei = false;

            foreach(string ci in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(ci);

                if (fi.Name.ToLower().Equals(getPath1))
                {
                    eins = true;
                }

                if (fi.Name.ToLower().Equals(getPath2))
                {
                    zwei = true;
                }
            }

            return eins & zwei;
        }

        /// <summary>
        /// The single name this provider answers to; SetControls matches against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list = new List<string>() { "Unit4Coda" };

            return list;
        }

        /// <summary>
        /// The match is exact and case-sensitive, so "unit4coda" returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool found = false;

            List<string> list = this.EmbeddedProvider();
            foreach (string curProvider in list)
            {
                if (curProvider.Equals(ProviderName))
                {
                    found = true;
                    break;
                }
            }

            return found;
        }

        /// <summary>
        /// Builds the client master entry for one fiscal-year folder. Every return yields a list
        /// with exactly one Mandantenstamm, either an error entry or the entry read from index.xml.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse ana = new Analyse();
            List<Mandantenstamm> VM_List = new List<Mandantenstamm>();
            Mandantenstamm VM = new Mandantenstamm();

            // überprüfen, ist das Fremdprogramm vorhanden?
            if (ErkennungArt == "manuell")
            {
                // Only manual detection checks the folder here; automatic detection treats the
                // provider as present.
                ana.FremdanbieterCheckManuell(ProviderName, PathZeitraum, VM);
            }
            else
            {
                VM.Result = true;
            }

            // On failure ErrorResult decides. Only "OK" returns an entry with an empty
            // Mandantennummer; any other answer falls through to the dtb_mandant2.csv lookup below
            // with this VM.
            if (VM.Result == false)
            {
                if (ana.ErrorResult(ProviderName).ToString().Equals("OK"))
                {
                    VM.Mandantennummer = string.Empty;

                    VM_List.Add(VM);

                    return VM_List;
                }
            }
            else
            {
                FileInfo file;

                List<string> ListeFiles = new List<string>();
                List<string> liste = new List<string>();
                List<string> StringList2 = new List<string>();
                // The search is recursive, so a unit4coda.txt in any subfolder is counted. More
                // than one is reported through Error_AnzahlJahre_Result as several years in one
                // folder.
                ListeFiles = Directory.EnumerateFiles(PathZeitraum, "unit4coda.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                if (ListeFiles.Count > 1)
                {
                    VM.Error_AnzahlJahre_Result(ListeFiles.Count, NameDerKlasse.Split('.').Last());

                    ListeFiles.Clear();
                    VM.Mandantennummer = string.Empty;
                    VM.Result = false;

                    VM_List.Add(VM);
                    return VM_List;
                }

                // With no file found, the loop is skipped and the VM from above goes on with
                // Result true and no name; with one file, a fresh VM replaces it.
                foreach (string CurFile in ListeFiles)
                {
                    VM = new Mandantenstamm();
                    // Parent of the file path is the folder holding unit4coda.txt; only an
                    // index.xml in that same folder is read, not in subfolders.
                    DirectoryInfo directory = new DirectoryInfo(CurFile);
                    directory = directory.Parent;
                    string dir = string.Empty;

                    if (directory.Exists)
                    {
                        dir = directory.FullName;
                    }

                    try
                    {
                        foreach (string curfile in Directory.EnumerateFiles(dir, "index.xml", System.IO.SearchOption.TopDirectoryOnly))
                        {
                            file = new FileInfo(curfile);
                            string idGrandparent = file.Directory.Name;
                            List<string> StringList1 = new List<string>();

                            XmlDocument doc = new XmlDocument();
                            doc.Load(file.FullName);

                            XmlNodeList nodeList1 = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int i = 0; i < nodeList1.Count; i++)
                            {
                                // Removing every "/" turns the closing tags into opening ones so
                                // the split below works; slashes inside the values are dropped as
                                // well.
                                StringList1.Add(nodeList1[i].InnerXml.Replace("/", ""));
                            }

                            for (int j = 0; j < StringList1.Count; j++)
                            {
                                // Example: "<Name>A<Name><Location>B<Location><Comment>C<Comment>"
                                // splits into "", "A", "", "B", "", "C", "", so index 1 is the
                                // name and index 3 the location. This relies on Name coming before
                                // Location.
                                string[] separator1 = { "<Name>", "<Location>", "<Comment>" };
                                string[] strArray = StringList1[j].Split(separator1, StringSplitOptions.None);

                                // InnerXml keeps an ampersand escaped as "&amp;"; it is written as
                                // "und" instead.
                                string Name = strArray[1].Replace(@"&amp;", "und");
                                string Ort = strArray[3];

                                // With several DataSupplier elements, each overwrites the previous
                                // one, so the last one's values remain.
                                VM.Name1 = Name;
                                VM.Kurzbezeichnung = Name;
                                VM.Ort = Ort;
                                VM.Result = true;
                                VM.PathOriginalFibu = file.DirectoryName;
                                VM.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Load or split errors, such as fewer than four parts, are only shown; VM
                        // keeps whatever was set before the error.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }

                liste.Clear();
                StringList2.Clear();
            }

            List<string> AlleMandantenstammFiles = new List<string>();
            // Reached both on success and on a failure whose ErrorResult was not "OK"; the search
            // covers the whole PathZeitraum tree.
            AlleMandantenstammFiles = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (AlleMandantenstammFiles.Count > 0)
            {
                VM.MandantenstammGespeichert(VM, AlleMandantenstammFiles);
            }

            VM_List.Add(VM);

            return VM_List;
        }

        public void DatenEinlesen(
            ThirdPartyProvidersImport thirdPartyProvidersImport,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string pathUnterkonto = string.Empty;
            // Any file whose name contains "export_" in any case qualifies; if several do, the
            // last one enumerated is used.
            foreach (string curfile in Directory.EnumerateFiles(faktoren.Path_Import, "*.*", System.IO.SearchOption.AllDirectories))
            {
                file = new FileInfo(curfile);

                if (file.Name.ToLower().Contains("export_"))
                {
                    pathUnterkonto = file.FullName;
                }
            }

            // Runs even when no export file was found, and must come before both readers because
            // they take every column position from Dict_Buchungen.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathUnterkonto))
            {
                Verdichtungskonten(pathUnterkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Buchungssaetze(pathUnterkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Fills Dict_Buchungen with column name to zero-based field index, taken from the
        /// VariableLength definition of the export_ table in the first index.xml found below
        /// Path_Import.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // A new dictionary on each call keeps column positions from an earlier import from
            // carrying over.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            List<string> StringListIndexXml = new List<string>();

            StringListIndexXml = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            if (StringListIndexXml.Count > 0)
            {
                DirectoryInfo directory = new DirectoryInfo(StringListIndexXml.First());
                DirectoryInfo directory2 = directory.Parent;

                if (File.Exists(Path.Combine(StringListIndexXml[0])))
                {
                    XmlDocument indexDoc = new XmlDocument();
                    try
                    {
                        indexDoc.Load(Path.Combine(StringListIndexXml[0]));
                        // Selects Table elements at any depth below any Media element.
                        XmlNodeList xnl = indexDoc.DocumentElement.SelectNodes("//Media//Table");
                        
                        XmlNode xn;
                        foreach (XmlNode node in xnl)
                        {
                            string url = node.SelectSingleNode("URL").InnerText ?? "";

                            // Uses the same "export_" test on the table's URL that DatenEinlesen
                            // uses on file names.
                            if (url.ToLower().Contains("export_"))
                            {
                                //Unterkonto
                                xn = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    // i counts only the children of VariableLength that have a
                                    // Name; one without, such as ColumnDelimiter, takes no column.
                                    // For example, with children ColumnDelimiter, Konto, Unterkonto,
                                    // these map to positions 0 and 1.
                                    int i = 0;
                                    foreach (XmlNode xn2 in xn.ChildNodes)
                                    {
                                        Datenfeld xnW = new Datenfeld();
                                        try
                                        {
                                            xnW.Feld = xn2.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // A duplicate name keeps its first position. With several
                                        // export_ tables, i restarts at 0 for each table, and
                                        // later tables only add names not yet present.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(xnW.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(xnW.Feld, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // With an empty or partial map, the readers skip every line whose key
                        // column is missing.
                        System.Windows.Forms.MessageBox.Show(
                        ex.Message + "\r\n\r\n" +
                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n\r\n" +
                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                        "Index.xml",
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "DatenfelderErmitteln",
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Hand);
                }

                StringListIndexXml.Clear();
            }
        }

        /// <summary>
        /// Collects the accounts that carry subaccounts. For each line whose Unterkonto value
        /// starts with D or K, the value two columns to its left is stored as a key in
        /// dictSkipkonten.
        /// </summary>
        private void Verdichtungskonten(string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            int lC = 0;
            using (StreamReader SR = new StreamReader(pathBuchungen, this.encoding))
            {
                string currentLine = SR.ReadLine();
                // Reading stops at the end of the file or at the first empty line, so lines after
                // a blank line are not read. lC is the 1-based line number passed to ErrorResult.
                while (!string.IsNullOrEmpty(currentLine))
                {
                    lC++;
                    Buchung buchung = new Buchung();

                    string[] tokens;
                    StringReader sR1;
                    TextFieldParser tfp1;
                    // Parses with quoted fields first. If ReadFields throws on a malformed line,
                    // such as a stray quote inside a field, it parses again treating quotes as
                    // plain characters; the Replace calls later remove them.
                    try
                    {
                        sR1 = new StringReader(currentLine);
                        tfp1 = new TextFieldParser(sR1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = (FieldType.Delimited);
                        tfp1.HasFieldsEnclosedInQuotes = (true);

                        tokens = tfp1.ReadFields();
                        tfp1.Dispose();
                        sR1.Dispose();
                        sR1 = null;
                    }
                    catch (Exception)
                    {
                        sR1 = new StringReader(currentLine);
                        tfp1 = new TextFieldParser(sR1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = (FieldType.Delimited);
                        tfp1.HasFieldsEnclosedInQuotes = (false);

                        tokens = tfp1.ReadFields();
                        tfp1.Dispose();
                        sR1.Dispose();
                        sR1 = null;
                    }

                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int pos;
                        // Without an Unterkonto column every line is skipped and dictSkipkonten
                        // stays empty.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Unterkonto", out pos))
                        {
                            // Example: Unterkonto at position 5 with tokens[5] = "D10001" and
                            // tokens[3] = "1400" stores "1400". An Unterkonto position below 2
                            // throws and goes to ErrorResult.
                            if (tokens[pos].StartsWith("D") || tokens[pos].StartsWith("K"))
                            {
                                buchung.KONTO = tokens[pos - 2].Replace(@"""", "");
                            }
                            else
                            {
                                currentLine = SR.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            currentLine = SR.ReadLine();
                            continue;
                        }

                        // The dictionary serves as a sorted set; the value is always 0.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung.KONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(buchung.KONTO, 0);
                        }
                    }
                    catch (Exception ex)
                    {
                        // On "OK" the line is skipped; otherwise reading stops and dictSkipkonten
                        // keeps what was gathered so far.
                        if (buchung.ErrorResult(ex, lC).ToString().Equals("OK"))
                        {
                            currentLine = SR.ReadLine();
                            continue;
                        }

                        return;
                    }

                    currentLine = SR.ReadLine();
                }
            }
        }

        /// <summary>
        /// Turns each export line into a Buchung against the clearing account. It registers one
        /// Sachkonto per new target account, then sorts both master lists by number.
        /// </summary>
        private void Buchungssaetze(string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> Dict_Sachkonten = new Dictionary<string, int>();
            Dictionary<string, int> Dict_Unterkonten = new Dictionary<string, int>();

            int lC = 0;
            using (StreamReader SR = new StreamReader(pathBuchungen, this.encoding))
            {
                string currentLine = SR.ReadLine();
                while (!string.IsNullOrEmpty(currentLine))
                {
                    lC++;
                    Buchung buchung = new Buchung();
                    Sachkonto sk = new Sachkonto();
                    Unterkonto uk = new Unterkonto();

                    string[] tokens;
                    StringReader sR1;
                    TextFieldParser tfp1;
                    try
                    {
                        sR1 = new StringReader(currentLine);
                        tfp1 = new TextFieldParser(sR1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = (FieldType.Delimited);
                        tfp1.HasFieldsEnclosedInQuotes = (true);

                        tokens = tfp1.ReadFields();
                        tfp1.Dispose();
                        sR1.Dispose();
                        sR1 = null;
                    }
                    catch (Exception)
                    {
                        sR1 = new StringReader(currentLine);
                        tfp1 = new TextFieldParser(sR1);
                        tfp1.Delimiters = new string[] { ";" };
                        tfp1.TextFieldType = (FieldType.Delimited);
                        tfp1.HasFieldsEnclosedInQuotes = (false);

                        tokens = tfp1.ReadFields();
                        tfp1.Dispose();
                        sR1.Dispose();
                        sR1 = null;
                    }

                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int pos;
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out pos))
                        {
                            // Periode is the fiscal-year month. faktoren.BuchungsMonat turns it
                            // into the booking date, whose calendar month and year are parsed back
                            // from the short date string.
                            buchung.WjMonat = Convert.ToInt32(tokens[pos].Replace(@"""", string.Empty));
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out pos))
                        {
                            buchung.AltKonto = tokens[pos].Replace(@"""", "");
                            // A D or K value two columns right of Konto replaces it, the same
                            // offset Verdichtungskonten uses. For "1400";"x";"D10001" AltKonto
                            // becomes "D10001".
                            if (tokens[pos + 2].StartsWith("D") || tokens[pos + 2].StartsWith("K"))
                            {
                                buchung.AltKonto = tokens[pos + 2].Replace(@"""", "");
                            }

                            double ptest;
                            // Normalises numeric accounts, so "01400" becomes "1400".
                            if (double.TryParse(buchung.AltKonto, out ptest))
                            {
                                buchung.AltKonto = ptest.ToString();
                            }
                            
                            sk.AltKonto = buchung.AltKonto;
                            sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sk.MANDANT = faktoren.Mandant_Nummer_Neu;

                            bool skipkonto = false;
                            double p;
                            // Numeric accounts reach SkipKonto_Check as integer text; others such
                            // as "D10001" are passed as they are.
                            if (double.TryParse(buchung.AltKonto, out p))
                            {
                                skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipkonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skipkonto)
                            {
                                currentLine = SR.ReadLine();
                                continue;
                            }

                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                            sk.KONTO = buchung.KONTO;

                            // Lines whose account Ermitteln_Konto rejects go to the static
                            // Liste_Hinweis_Konten_Buchungen and are not imported.
                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);

                                currentLine = SR.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            // Without a Konto column every line is skipped.
                            currentLine = SR.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontoname", out pos))
                        {
                            sk.BEZEICHNUNG = tokens[pos].Replace(@"""", "");
                            sk.KURZBEZ = sk.BEZEICHNUNG;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out pos))
                        {
                            buchung.BELEGDATUM = tokens[pos].Replace(@"""", string.Empty);
                            buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out pos))
                        {
                            buchung.BELEGNR = tokens[pos].Replace(@"""", string.Empty);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Rechnungsnr", out pos))
                        {
                            buchung.BELEGNR2 = tokens[pos].Replace(@"""", string.Empty);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BuchungstextZeile", out pos))
                        {
                            buchung.BUCHUNGSTEXT = tokens[pos].Replace(@"""", string.Empty).Replace(";", " ");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out pos))
                        {
                            buchung.BetragVorzeichen = tokens[pos].Replace(@"""", string.Empty);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Euro", out pos))
                        {
                            buchung.BETRAG = Convert.ToDouble(tokens[pos].Replace(@"""", string.Empty));
                        }

                        // "credit" in any case makes the amount a Haben amount; every other value,
                        // such as "debit", makes it Soll. The amount itself keeps its sign.
                        if (buchung.BetragVorzeichen.ToLower() == "credit")
                        {
                            buchung.BetragHaben = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BetragSoll = buchung.BETRAG;
                        }

                        // Every booking gets BUCHUNGSSL "4" and the clearing account from faktoren
                        // as its counter account, so each line is posted one-sided.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // The booking is stored before the account handling below, so a line that
                        // skips registering its account still keeps its booking.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        // Sachkonto

                        if (!Dict_Sachkonten.ContainsKey(sk.KONTO))
                        {
                            // A D or K line continues without recording KONTO, so a later ordinary
                            // line with the same KONTO can still register it. The first registered
                            // line supplies the account name.
                            if (sk.AltKonto.StartsWith("D") || sk.AltKonto.StartsWith("K"))
                            {
                                currentLine = SR.ReadLine();
                                continue;
                            }

                            Dict_Sachkonten.Add(sk.KONTO, 0);
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A "return" here ends the method before the sorting below, leaving both
                        // lists unsorted.
                        if (buchung.ErrorResult(ex, lC).ToString().Equals("OK"))
                        {
                            currentLine = SR.ReadLine();
                            continue;
                        }

                        return;
                    }

                    currentLine = SR.ReadLine();
                }
            }

            // Parses each KONTO as a 64-bit integer, so "800" sorts before "1200".
            // ListeStammUnterkonten is not filled here, but it is sorted by KONTO and then
            // UKTO_KONTONR.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Code page 1252 by default. Both readers open the export file with this encoding, and it
        /// can be replaced from outside.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        #endregion
    }
    #endregion
}
