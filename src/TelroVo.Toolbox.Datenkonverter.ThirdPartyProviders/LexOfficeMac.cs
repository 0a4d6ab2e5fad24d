/*
 * Turns one client's accounting export folder into client master data, account lists and postings
 * for the conversion tool. CanConvert recognises such a folder when the journal, the
 * chart-of-accounts CSV and index.xml are all present. MandantenstammAusWirtschaftsjahr builds a
 * single client record from index.xml and the chart of accounts: it reads the name, address,
 * fiscal year and account-framework hints. DatenEinlesen later finds the CSV files under the
 * import path and runs SachKonten, Debitoren, Kreditoren and Buchungen in that fixed order,
 * filling the lists of the shared ThirdPartyProvidersImport. Every CSV read uses the encoding
 * property, so a caller must set it before either entry point if the export is not UTF-8.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one export format, chosen by name through EmbeddedProvider and SetControls. It
    /// keeps no state between calls except the encoding property, so every import method works only
    /// on its arguments and the ThirdPartyProvidersImport it is given.
    /// </summary>
    internal class LexOfficeMac : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing-type code that the host reads for this provider; it is passed on as it
        /// stands.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// The only flag here with a setter and a default; false unless the host switches it.
        /// </summary>
        public bool Automatically { get; set; } = false;
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// The block of constant flags below tells the host form which options this provider offers
        /// and how they start out. Only account, debtor, creditor and posting import are enabled
        /// and checked, document processing is on, prefix handling is off and both prefix values
        /// are zero. Changing a value here changes what the user can pick, not what DatenEinlesen
        /// reads.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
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
        public bool Dokumente_Aufbereiten { get { return true; } }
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
        /// Object.ToString is not overridden, so this yields the namespace-qualified type name;
        /// callers use Split('.').Last() on it to get the bare class name "LexOfficeMac" as the
        /// provider label.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }
        /// <summary>
        /// Compares file names only, without the directory, and ignores case, so matching files may
        /// sit in any subfolder of the list. The debtor and creditor master files are not required;
        /// a folder missing them still counts as convertible, and their import is then simply
        /// skipped. All three of the required files must be found, otherwise the result is false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string f_exp_jou = "export_journal.csv";
            string f_exp_kto = "export_kontenplan.csv";
            string f_Index = "index.xml";

            bool can_convert_exp_jou = false;
            bool can_convert_exp_kto = false;
            bool can_convert_Index = false;

            foreach (var finfo in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(finfo);
                if (fi.Name.ToLower().Equals(f_exp_jou.ToLower())) can_convert_exp_jou = true;
                if (fi.Name.ToLower().Equals(f_exp_kto.ToLower())) can_convert_exp_kto = true;
                if (fi.Name.ToLower().Equals(f_Index.ToLower())) can_convert_Index = true;
            }


            if (can_convert_exp_jou && can_convert_exp_kto && can_convert_Index) return true;
            else return false;
        }
        /// <summary>
        /// Display names under which this provider can be chosen; SetControls compares against them
        /// exactly, including case.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list = new List<string>() { "LexOfficeMac", "Lexware Office Mac" };
            return list;
        }
        /// <summary>
        /// Returns true only when ProviderName equals one of the names from EmbeddedProvider; it
        /// changes no control state itself.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool found = false;
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    found = true;
                    break;
                }
            }
            return found;
        }
        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm, successful or not. With
        /// ErkennungArt "manuell" a manual check decides first; any other value goes straight to
        /// automatic detection. Detection reads client name and address from DataSupplier in
        /// index.xml and the fiscal year from the first dated Table entry. The account framework is
        /// inferred from well-known account descriptions in the chart of accounts. Most steps
        /// swallow their exceptions, so a malformed part leaves the matching fields unset instead
        /// of stopping the rest.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liste = new List<Mandantenstamm>();
            FileInfo fibu;
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            if (ErkennungArt == "manuell") analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else mandantenstamm.Result = true;

            // A failed manual check ends here with the failed record only when ErrorResult answers
            // "OK". Any other answer falls through with Result still false, which skips detection
            // but still runs the dtb_mandant2.csv step below.
            if (mandantenstamm.Result == false && analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                liste.Add(mandantenstamm);
                return liste;
            }

            if (mandantenstamm.Result)
            {
                List<string> indexxml = new List<string>();
                // Each index.xml is taken as one fiscal year. More than one below PathZeitraum
                // means several years were exported together, and that is reported instead of
                // guessed.
                indexxml = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (indexxml.Count > 1)
                {
                    // The error result string is not used further. The returned record carries
                    // Result false and an empty Mandantennummer, which is how the caller sees the
                    // rejection.
                    string ExceptionString = mandantenstamm.Error_AnzahlJahre_Result(indexxml.Count, NameDerKlasse.Split('.').Last()).ToString();

                    indexxml.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    liste.Add(mandantenstamm);

                    return liste;
                }

                // rechtlicher Zustand, The name of Lexoffice should become 'Mandant Name1'
                string mindexxmlFile = indexxml.FirstOrDefault();

                try
                {
                    // Because the count check above returns when there are several files, this
                    // loop runs at most once. With no index.xml at all it is skipped,
                    // mindexxmlFile is null, and File.Exists(null) is false, so the fiscal-year
                    // step is skipped too.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        fibu = new FileInfo(file);
                        string name = fibu.Directory.Name;

                        List<string> ListeStamm = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(fibu.FullName);
                        // InnerXml keeps the child tags of DataSupplier as text; stripping every
                        // "/" turns closing tags into opening ones so that one Split can cut at
                        // both. Slashes inside the values are removed as well.
                        XmlNodeList mndnt = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < mndnt.Count; i++)
                        {
                            ListeStamm.Add(mndnt[i].InnerXml.Replace("/", ""));
                        }

                        //hier werden die Mandanten-Stammdaten rechtlicher Zustand und Datenherkunft aus dem index.xml geholt
                        //bei LexOfficeMAC heißt die Mandantenstammdaten-Datei aber export_debitorenstammdaten.csv bzw. export_kreditorenstammdaten.csv.
                        //Diese Stammdaten werden weiter unten aus diesen Dateien selbst ausgelesen sobald die entsprechenden Checkboxen im Formular ausgewählt wurden.
                        for (int i = 0; i < ListeStamm.Count; i++)
                        {
                            try
                            {
                                // Worked example: "<Name>Muster GmbH</Name><Location>Weg 1
                                // ...</Location>" becomes "<Name>Muster GmbH<Name><Location>Weg 1
                                // ...<Location>". Splitting at the three tags gives "", "Muster
                                // GmbH", "", "Weg 1 ...", so index 1 is the name and index 3 the
                                // location. CDATA wrappers are then peeled off by the Replace
                                // chain, and "&amp;" becomes "und".
                                string[] spalte = { "<Name>", "<Location>", "<Comment>" };
                                string[] ListeWerte = ListeStamm[i].Split(spalte, StringSplitOptions.None);
                                mandantenstamm.Name1 = ListeWerte[1].Replace("&amp;", "und")
                                                                    .Replace("!", string.Empty)
                                                                    .Replace("[CDATA[", string.Empty)
                                                                    .Replace("]", string.Empty)
                                                                    .Replace("<", string.Empty)
                                                                    .Replace(">", string.Empty)
                                                                    .TrimStart();
                                mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                                // The location is split at every space, with token 0 as Strasse,
                                // token 1 as Plz and token 2 as Ort. So "Hauptstr 12345 Ort" maps
                                // cleanly, while a value with more spaces shifts the parts. A
                                // value with fewer than three tokens throws, and the empty catch
                                // leaves the later fields unset.
                                string[] addr = ListeWerte[3].Split(' ');
                                mandantenstamm.Strasse = addr[0]
                                                    .Replace("!", string.Empty)
                                                    .Replace("[CDATA[", string.Empty)
                                                    .Replace("]", string.Empty)
                                                    .Replace("<", string.Empty)
                                                    .Replace(">", string.Empty)
                                                    .TrimStart();
                                mandantenstamm.Plz = addr[1]
                                                    .Replace("!", string.Empty)
                                                    .Replace("[CDATA[", string.Empty)
                                                    .Replace("]", string.Empty)
                                                    .Replace("<", string.Empty)
                                                    .Replace(">", string.Empty)
                                                    .TrimStart();
                                mandantenstamm.Ort = addr[2]
                                                    .Replace("!", string.Empty)
                                                    .Replace("[CDATA[", string.Empty)
                                                    .Replace("]", string.Empty)
                                                    .Replace("<", string.Empty)
                                                    .Replace(">", string.Empty)
                                                    .TrimStart();
                            }
                            catch (Exception) { }
                        }

                        // These are set even when no DataSupplier entry was parsed, so a found
                        // index.xml always marks the record as successful and points
                        // PathOriginalFibu at its folder.
                        mandantenstamm.PathOriginalFibu = fibu.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }
                }
                catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); }

                // Reads the fiscal year in a second pass over the same index.xml, pairing each
                // table URL with its Validity period.
                if (File.Exists(mindexxmlFile))
                {
                    try
                    {
                        List<string> ListeStamm = new List<string>();
                        fibu = new FileInfo(mindexxmlFile);
                        mandantenstamm.PathOriginalFibu = fibu.DirectoryName;

                        XmlDocument doc = new XmlDocument();
                        try
                        {
                            doc.Load(fibu.FullName);
                            // The table URLs are sorted with the default string ordering. The
                            // period taken later therefore belongs to the first URL in that
                            // ordering that has a usable Validity, not to the first table in the
                            // file.
                            XmlNodeList mndnt = doc.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; i <= mndnt.Count - 1; i++) ListeStamm.Add(mndnt[i].InnerXml);
                            ListeStamm = ListeStamm.OrderBy(q => q).ToList();
                        }
                        catch (Exception) { }

                        Zeitraum Datei = new Zeitraum();
                        List<Zeitraum> ListeTabelle = new List<Zeitraum>();

                        //hier wird das zu konvertierende Wirtschaftsjahr aus |index.xml ausgelesen
                        XmlDocument xd = new XmlDocument();
                        xd.Load(fibu.FullName); //lädt index.xml
                        // The "//" steps select every Table below any Media element at any depth
                        // in index.xml.
                        XmlNodeList list = xd.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int i = 0; i < ListeStamm.Count; i++)
                            {
                                foreach (XmlNode node in list)
                                {
                                    // Tables are matched to the sorted URL list by exact URL text.
                                    // A Table without a URL child throws on InnerText; the outer
                                    // empty catch then ends the whole matching loop.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (ListeStamm[i] ?? ""))
                                    {
                                        XmlNode ChildRoot = node.SelectSingleNode("Validity");
                                        if (ChildRoot != null)
                                        {
                                            try
                                            {
                                                // Takes the first Validity child that has both From
                                                // and To. A child missing either throws on
                                                // InnerText, and the continue skips to the next
                                                // child, while the break stops after the first
                                                // complete one, so each table adds at most one
                                                // period.
                                                foreach (XmlNode Childnode in ChildRoot.ChildNodes)
                                                {
                                                    Datei = new Zeitraum();
                                                    Datei.Datei = ListeStamm[i];
                                                    try
                                                    {
                                                        Datei.Anfang = Childnode.SelectSingleNode("From").InnerText;
                                                        Datei.Ende = Childnode.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception) { continue; }
                                                    ListeTabelle.Add(Datei);
                                                    break;
                                                }
                                            }
                                            catch (Exception) { }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception) { }

                        List<string> period = new List<string>();
                        // Only the first collected period is used. If none was found, every Wj
                        // field keeps its previous value.
                        if (ListeTabelle.Count > 0)
                        {
                            foreach (Zeitraum zr in ListeTabelle)
                            {
                                period.Add(zr.Anfang + ";" + zr.Ende);
                                break;
                            }

                            string[] spalten;
                            spalten = period[0].Split(';');

                            // Formats for the check below; the de-DE culture affects only the
                            // AM/PM designators and the meaning of "/" as the date separator.
                            string[] Formate = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };

                            // Worked example for the first branch: "31/12/2023" parses with
                            // "dd/MM/yyyy", and the fixed offsets give Tag "31" from 0–2, Monat
                            // "12" from 3–5 and Jahr "2023" from 6–10. The end date is cut with
                            // the same offsets, and only the start value is tested against the
                            // formats.
                            if (DateTime.TryParseExact(spalten[0], Formate, new CultureInfo("de-DE"), DateTimeStyles.None, out _))
                            {
                                mandantenstamm.WjBeginn = spalten[0];
                                mandantenstamm.WjBeginnTag = spalten[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = spalten[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = spalten[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEnde = spalten[1];
                                mandantenstamm.WjEndeTag = spalten[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = spalten[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = spalten[1].Substring(6, 4);
                            }
                            else
                            {
                                // Any text that fails the formats is read as year, month, day
                                // packed without separators. Worked example: "20230101" gives Jahr
                                // "2023" from 0–4, Monat "01" from 4–6 and Tag "01" from 6–8, and
                                // WjBeginn is rebuilt as "01.01.2023". Shorter text throws and
                                // reaches the catch that shows a message box.
                                mandantenstamm.WjBeginnTag = spalten[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = spalten[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = spalten[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEndeTag = spalten[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = spalten[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = spalten[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }
                        }

                    }
                    catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information); }
                }

                try
                {
                    // kontenrahmen, check by the accounts of the bank, cash, edv acccounts
                    List<string> Suchpfad_Bank = new List<string>();
                    List<string> csv_kontenplan = new List<string>();
                    // The chart-of-accounts CSV is searched recursively; the first match is used.
                    Suchpfad_Bank = Directory.EnumerateFiles(PathZeitraum, "export_kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (Suchpfad_Bank.Count > 0)
                    {
                        // Fixed column layout of export_kontenplan.csv: column 0 holds the account
                        // number and column 1 the description. Both are read without a header
                        // lookup.
                        int position_konto      = 1;
                        int Value               = 0;

                        string Bank_1           = string.Empty;
                        string Debi_1           = string.Empty;
                        string Transit_1        = string.Empty;
                        string Kasse_1          = string.Empty;
                        string EDV_1            = string.Empty;
                        string Sachkonten_l     = string.Empty;
                        string Kreditoren_0     = string.Empty;

                        csv_kontenplan = File.ReadAllLines(Suchpfad_Bank[0], encoding).ToList();
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            // Each of the seven scans finds the first row whose description, with
                            // quotes removed and lowercased, starts with a given German keyword,
                            // and takes its account number. A row with fewer than two columns
                            // makes ElementAt throw, and the empty catch at the end abandons
                            // framework detection altogether.
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank_1 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                // The round trip through Int64 drops leading zeros, so "01200"
                                // becomes "1200". A non-numeric number throws and abandons
                                // detection. An account that was not found stays an empty string.
                                Bank_1 = Convert.ToString(Convert.ToInt64(Bank_1));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Debi_1 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                Debi_1 = Convert.ToString(Convert.ToInt64(Debi_1));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("transit"))
                            {
                                Transit_1 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                Transit_1 = Convert.ToString(Convert.ToInt64(Transit_1));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse_1 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                Kasse_1 = Convert.ToString(Convert.ToInt64(Kasse_1));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDV_1 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                EDV_1 = Convert.ToString(Convert.ToInt64(EDV_1));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                            {
                                Sachkonten_l = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                Sachkonten_l = Convert.ToString(Convert.ToInt64(Sachkonten_l));
                                break;
                            }
                        }
                        for (int i = 0; i < csv_kontenplan.Count; i++)
                        {
                            if (csv_kontenplan[i].Split(';').ElementAt(position_konto).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen"))
                            {
                                Kreditoren_0 = csv_kontenplan[i].Split(';').ElementAt(Value).Replace("\"", string.Empty);
                                Kreditoren_0 = Convert.ToString(Convert.ToInt64(Kreditoren_0));
                                break;
                            }
                        }
                        // All seven numbers are handed over together, found or not; whether SKR
                        // gets set is checked right after.
                        mandantenstamm.SkrParameter(mandantenstamm, Bank_1, Debi_1, Transit_1, Kasse_1, EDV_1, Sachkonten_l, Kreditoren_0);

                        if (!string.IsNullOrEmpty(mandantenstamm.SKR))
                        {
                            // The person-account length is always one more than the
                            // general-account length; for example, LaengeSachkonten "4" gives "5".
                            // A non-numeric LaengeSachkonten throws into the empty catch, leaving
                            // these three fields unset.
                            mandantenstamm.LaengePersonenkonten  = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }
                    }
                    Suchpfad_Bank.Clear();
                    csv_kontenplan.Clear();
                }
                catch (Exception) { }
            }

            List<string> dtbmandant2csv = new List<string>();
            // Runs even after a failed manual check and after detection, so it always sees the
            // detected values; it is given every dtb_mandant2.csv found below PathZeitraum.
            dtbmandant2csv = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (dtbmandant2csv.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, dtbmandant2csv);
            }

            liste.Add(mandantenstamm);

            return liste;
        }
        /// <summary>
        /// Collects at most one file path per kind from every CSV under Path_Import, recursively
        /// and by case-insensitive name. If a name occurs more than once, the last one enumerated
        /// wins. A kind whose checkbox in faktoren is off keeps an empty path and is skipped below.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string lexoffice_sachkonten     = string.Empty;
            string lexoffice_deb_stamm      = string.Empty;
            string lexoffice_kred_stamm     = string.Empty;
            string lexoffice_buchungen      = string.Empty;

            foreach (var f_name in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                file = new FileInfo(f_name);
                string fname = file.Name.ToLower();

                if (fname.Equals("export_kontenplan.csv"))              { if (faktoren.Chk_Sachkonten) lexoffice_sachkonten = file.FullName; }
                else if (fname.Equals("export_debitorenstammdaten.csv"))    { if (faktoren.Chk_Debitoren)   lexoffice_deb_stamm  = file.FullName; }
                else if (fname.Equals("export_kreditorenstammdaten.csv"))   { if (faktoren.Chk_Kreditoren)  lexoffice_kred_stamm = file.FullName; }
                else if (fname.Equals("export_journal.csv"))                { if (faktoren.Chk_Buchungen)   {lexoffice_buchungen  = file.FullName;

                                                                                                            // Belege_Ermitteln runs once for every journal file
                                                                                                            // found, before any posting is read, and only when
                                                                                                            // postings and document processing are both on.
                                                                                                            if (faktoren.Dokumente_Aufbereiten) thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                                                                                                            }
                                                                            }
            }

            // Fixed order: general accounts, then debtors, then creditors, then postings; each
            // step appends to its own list in thirdPartyProvidersImport.
            if (!string.IsNullOrEmpty(lexoffice_sachkonten)) SachKonten(lexoffice_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(lexoffice_deb_stamm))  Debitoren(lexoffice_deb_stamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(lexoffice_kred_stamm)) Kreditoren(lexoffice_kred_stamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(lexoffice_buchungen))  Buchungen(lexoffice_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }
        /// <summary>
        /// Imports general-ledger accounts from the chart of accounts. It skips debtor and creditor
        /// rows and splits dotted account numbers into a main account and a subaccount. Both result
        /// lists are sorted numerically afterwards.
        /// </summary>
        private void SachKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> header = new Dictionary<string, int>();

            // PrepareData splits each line at ";" using the shared encoding; the quotes in the
            // fields are removed per field below.
            List<string[]> csvdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;
            foreach (string[] inhalt in csvdaten)
            {
                // The first row is the header. Column names are mapped to their index; a
                // duplicated column name keeps its first position, and later lookups go only by
                // name.
                if (zeile == 0)
                {
                    if (header.Count == 0)
                    {
                        for (int count = 0; count < inhalt.Length; count++)
                        {
                            if (!header.ContainsKey(inhalt[count])) header.Add(inhalt[count], count);
                        }
                    }
                    zeile++;
                }
                else
                {
                    Sachkonto stamm_SK = new Sachkonto();
                    zeile++;
                    Unterkonto stamm_UK = new Unterkonto();

                    try
                    {
                        stamm_SK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stamm_SK.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // KONTO_NR is required. Without that column every data row is skipped. The
                        // numeric round trip drops leading zeros, so "0480" becomes "480", before
                        // the number goes through the old framework's conversion.
                        if (header.TryGetValue("KONTO_NR", out int val))
                        {
                            stamm_SK.AltKonto = inhalt[val].Replace("\"", "");
                            if (Double.TryParse(stamm_SK.AltKonto, out double neukonto)) stamm_SK.AltKonto = neukonto.ToString();

                            stamm_SK.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stamm_SK.AltKonto, faktoren.KrWechselAktiv);
                            // A converted number that is not numeric means no target account
                            // exists. It is listed as rejected only when no framework change is
                            // active; otherwise the row is dropped without a note.
                            if (!Double.TryParse(stamm_SK.KONTO, out double doub))
                            {
                                if (!faktoren.KrWechselAktiv) { stamm_SK.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(stamm_SK); }
                                continue;
                            }
                        }
                        else continue;
                        if (header.TryGetValue("KONTO_ART", out val))
                        {
                            stamm_SK.KONTENART = inhalt[val].Replace("\"", "");
                            // Debtor and creditor rows are skipped here because Debitoren and
                            // Kreditoren import them from their own master files. Every other type
                            // is cleared, and a missing KONTO_ART column skips all rows.
                            if (stamm_SK.KONTENART.ToLower().Equals("debitor") || stamm_SK.KONTENART.ToLower().Equals("kreditor")) continue;
                            else stamm_SK.KONTENART = string.Empty;
                        }
                        else continue;

                        if (header.TryGetValue("KONTO_BEZ", out val))
                        {
                            stamm_SK.KURZBEZ = inhalt[val].Replace("\"", "");
                            stamm_SK.BEZEICHNUNG = stamm_SK.KURZBEZ;
                        }

                        // A dot in the converted number marks a subaccount. Worked example:
                        // "1200.1" keeps KONTO "1200" and passes "1" as the subaccount with the
                        // description. The main account's descriptions are blanked so that the
                        // name belongs to the subaccount only.
                        string[] sachkonto = stamm_SK.KONTO.Split('.');

                        if (sachkonto.Length > 1)
                        {
                            stamm_SK.KONTO = sachkonto[0];
                            stamm_UK.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sachkonto[1], stamm_SK.BEZEICHNUNG, sachkonto[0]);
                            stamm_SK.KURZBEZ = "";
                            stamm_SK.BEZEICHNUNG = "";
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stamm_SK);

                        // The Unterkonto is created for every row but added only when
                        // UnterkontoSachkontoErmitteln has set its record type to "UK", which only
                        // happens in the dotted case.
                        if (stamm_UK.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(stamm_UK);
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult decides per failed row: "OK" skips the row, anything else
                        // abandons the file at once. That exit also skips the sorting below,
                        // leaving the lists in file order.
                        if (stamm_SK.ErrorResult(ex, zeile).ToString() == "OK") continue;
                        else return;
                    }
                }
            }
            // Sorts the whole list, including entries already there before this call; a KONTO that
            // is not an integer throws here, outside any catch.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Imports debtor master data. Each row needs KontoNr, which is converted to the new
        /// framework, optionally multiplied and checked against the debtor range; the address and
        /// tax fields are then copied by column name.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> header = new Dictionary<string, int>();
            List<string[]> csvdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;

            foreach (string[] inhalt in csvdaten)
            {
                if (zeile == 0)
                {
                    if (header.Count == 0)
                    {
                        for (int count = 0; count < inhalt.Length; count++)
                        {
                            if (!header.ContainsKey(inhalt[count])) header.Add(inhalt[count], count);
                        }
                    }
                    zeile++;
                }
                else
                {
                    Personenkonto stamm_Dk = new Personenkonto();
                    zeile++;

                    try
                    {
                        stamm_Dk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stamm_Dk.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (header.TryGetValue("KontoNr", out int val))
                        {
                            stamm_Dk.AltKonto = inhalt[val].Replace("\"", "");
                            if (Double.TryParse(stamm_Dk.AltKonto, out double neukonto)) stamm_Dk.AltKonto = neukonto.ToString();

                            // Same conversion and rejection rule as for general accounts, but with
                            // the person-account converter.
                            stamm_Dk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Dk.AltKonto, faktoren.KrWechselAktiv);
                            if (!Double.TryParse(stamm_Dk.KONTO, out double doub))
                            {
                                if (!faktoren.KrWechselAktiv) { stamm_Dk.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Dk); }
                                continue;
                            }

                            // Widens the account numbers when a multiplier above 1 is set; for
                            // example, 10000 × 10 gives 100000. The check that follows compares
                            // this widened number with the new debtor range.
                            if (faktoren.Multiplikator_Personenkonten > 1) stamm_Dk.KONTO = Convert.ToString(Convert.ToInt64(stamm_Dk.KONTO) * faktoren.Multiplikator_Personenkonten);
                            if (Convert.ToInt64(stamm_Dk.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stamm_Dk.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // An account outside the range is listed for the user and skipped
                                // when Error_Multiplizieren answers "OK"; any other answer
                                // abandons the file and skips the final sort.
                                if (stamm_Dk.Error_Multiplizieren("Debitoren").ToString() == "OK") { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Dk); continue; }
                                else return;
                            }
                        }
                        else continue;

                        if (header.TryGetValue("KontoBezeichnung", out val))
                        {
                            stamm_Dk.KURZBEZ = inhalt[val].Replace("\"", "");
                            stamm_Dk.BEZEICHNUNG = stamm_Dk.KURZBEZ;
                        }
                        if (header.TryGetValue("Strasse", out val))
                        {
                            stamm_Dk.STRASSE = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("PLZ", out val))
                        {
                            stamm_Dk.PLZ = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("Ort", out val))
                        {
                            stamm_Dk.ORT = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("Land", out val))
                        {
                            // Every "DE" in the value is replaced by "D". The ISO code is stored
                            // only when the raw value has exactly two characters; for example,
                            // "DE" gives LAND "D" and LandIsoCode "DE", while "Deutschland" sets
                            // no ISO code.
                            stamm_Dk.LAND = inhalt[val].Replace("\"", "").Replace("DE", "D").TrimEnd();
                            if (inhalt[val].Replace("\"", "").Length == 2)
                            {
                                stamm_Dk.LandIsoCode = inhalt[val].Replace("\"", "")
                                                                  .Replace("„", string.Empty)
                                                                  .Replace("“", string.Empty).TrimEnd();
                            }
                        }
                        if (header.TryGetValue("Ort", out val))
                        {
                            stamm_Dk.ORT = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("UStID", out val))
                        {
                            stamm_Dk.USTID = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("StNr", out val))
                        {
                            stamm_Dk.STEUERNUMMER = inhalt[val].Replace("\"", "");
                        }

                        // Rows without a matching column keep that field at its Personenkonto
                        // default.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stamm_Dk);
                    }
                    catch (Exception ex)
                    {
                        if (stamm_Dk.ErrorResult(ex, zeile).ToString() == "OK") continue;
                        else return;
                    }
                }
            }

            // Numeric sort by KONTO over the whole debtor list; a non-integer KONTO throws outside
            // any catch.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Imports creditor master data row by row in the same way as Debitoren, but checks against
        /// the creditor range and fills ListeStammKreditoren.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> header = new Dictionary<string, int>();
            List<string[]> csvdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;

            foreach (string[] inhalt in csvdaten)
            {
                if (zeile == 0)
                {
                    if (header.Count == 0)
                    {
                        for (int count = 0; count < inhalt.Length; count++)
                        {
                            if (!header.ContainsKey(inhalt[count])) header.Add(inhalt[count], count);
                        }
                    }
                    zeile++;
                }
                else
                {
                    Personenkonto stamm_Kk = new Personenkonto();
                    zeile++;

                    try
                    {
                        stamm_Kk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stamm_Kk.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (header.TryGetValue("KontoNr", out int val))
                        {
                            stamm_Kk.AltKonto = inhalt[val].Replace("\"", "");
                            if (Double.TryParse(stamm_Kk.AltKonto, out double neukonto)) stamm_Kk.AltKonto = neukonto.ToString();

                            stamm_Kk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_Kk.AltKonto, faktoren.KrWechselAktiv);
                            if (!Double.TryParse(stamm_Kk.KONTO, out double doub))
                            {
                                if (!faktoren.KrWechselAktiv) { stamm_Kk.Abgelehnt = true; ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kk); }
                                continue;
                            }

                            if (faktoren.Multiplikator_Personenkonten > 1) stamm_Kk.KONTO = Convert.ToString(Convert.ToInt64(stamm_Kk.KONTO) * faktoren.Multiplikator_Personenkonten);
                            // Accounts outside the new creditor range go through the same per-row
                            // decision as debtors: listed and skipped on "OK", otherwise the file
                            // is abandoned.
                            if (Convert.ToInt64(stamm_Kk.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stamm_Kk.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (stamm_Kk.Error_Multiplizieren("Kreditoren").ToString() == "OK") { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_Kk); continue; }
                                else return;
                            }
                        }
                        else continue;

                        if (header.TryGetValue("KontoBezeichnung", out val))
                        {
                            stamm_Kk.KURZBEZ = inhalt[val].Replace("\"", "");
                            stamm_Kk.BEZEICHNUNG = stamm_Kk.KURZBEZ;
                        }
                        if (header.TryGetValue("Strasse", out val))
                        {
                            stamm_Kk.STRASSE = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("PLZ", out val))
                        {
                            stamm_Kk.PLZ = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("Ort", out val))
                        {
                            stamm_Kk.ORT = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("Land", out val))
                        {
                            // Same country handling as for debtors: quotes removed, "DE" shortened
                            // to "D", and an ISO code only for two-character values.
                            stamm_Kk.LAND = inhalt[val].Replace("\"", "").Replace("DE", "D").TrimEnd();
                            if (inhalt[val].Replace("\"", "").Length == 2)
                            {
                                stamm_Kk.LandIsoCode = inhalt[val].Replace("\"", "")
                                                                  .Replace("„", string.Empty)
                                                                  .Replace("“", string.Empty).TrimEnd();
                            }
                        }
                        if (header.TryGetValue("Ort", out val))
                        {
                            stamm_Kk.ORT = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("UStID", out val))
                        {
                            stamm_Kk.USTID = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("StNr", out val))
                        {
                            stamm_Kk.STEUERNUMMER = inhalt[val].Replace("\"", "");
                        }

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stamm_Kk);
                    }
                    catch (Exception ex)
                    {
                        if (stamm_Kk.ErrorResult(ex, zeile).ToString() == "OK") continue;
                        else return;
                    }
                }
            }

            // Numeric sort by KONTO over the whole creditor list, as for debtors.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Imports the journal. Each row yields one main posting in ListeBuchung, optionally
        /// followed by one tax posting built from its output or input tax columns. Rows are dropped
        /// when their account is in the skip list, an account is rejected, the booking year lies
        /// after the fiscal year, or the amount is zero.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> csvdaten = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;
            Dictionary<string, int> header = new Dictionary<string, int>();

            foreach (string[] inhalt in csvdaten)
            {
                if (zeile == 0)
                {
                    if (header.Count == 0)
                    {
                        for (int count = 0; count < inhalt.Length; count++)
                        {
                            if (!header.ContainsKey(inhalt[count])) header.Add(inhalt[count], count);
                        }
                    }
                    zeile++;
                }
                else
                {
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    string Ust_Konto = string.Empty;
                    string Vst_Konto = string.Empty;
                    string Ust_Betrag = string.Empty;
                    string Vst_Betrag = string.Empty;

                    // Counted before processing, so zeile matches the 1-based file line handed to
                    // ErrorResult: the header is 1 and the first data row is 2.
                    zeile++;
                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (header.TryGetValue("KONTO_NR", out int val))
                        {
                            buchung.AltKonto = inhalt[val].Replace("\"", "");
                            if (Double.TryParse(buchung.AltKonto, out double neukonto)) buchung.AltKonto = neukonto.ToString();

                            bool SkippKZ = false;
                            // The skip check gets the integer form when the account is numeric, so
                            // "01590" and "1590" are treated alike; non-numeric accounts are
                            // checked as they are.
                            if (Double.TryParse(buchung.AltKonto, out double ktoverificator))
                            {
                                SkippKZ = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                SkippKZ = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                            if (SkippKZ == true) continue;

                            // The shared Unterkonto instance goes to both the account and the
                            // counter-account lookup. A rejection from either one lists the
                            // posting as rejected and drops the row.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }
                        }
                        else continue;

                        // GKTO_NR is optional; without it GEGENKONTO stays unset, which later
                        // sends the output tax posting to the clearing account.
                        if (header.TryGetValue("GKTO_NR", out val))
                        {
                            buchung.AltGegenkonto = inhalt[val].Replace("\"", "");
                            if (Double.TryParse(buchung.AltGegenkonto, out double neukonto)) buchung.AltGegenkonto = neukonto.ToString();

                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }
                        }

                        //BUCHUNGS-ID ist nur bei gelöschten Buchungen nicht eindeutig
                        if (header.TryGetValue("BUCHUNG_ID", out val))
                        {
                            buchung.Buchungssatznummer = inhalt[val].Replace("\"", "");
                            buchung.SortNumber = buchung.Buchungssatznummer;
                        }

                        if (header.TryGetValue("BUJA", out val))
                        {
                            // Drops postings whose booking year is later than the fiscal-year
                            // end's year; for example, with a fiscal year ending 31.12.2023, BUJA
                            // 2024 is skipped. Earlier years are kept, and a non-numeric BUJA
                            // throws into the row catch.
                            if (Convert.ToInt32(inhalt[val].Replace("\"", "")) > (Convert.ToDateTime(faktoren.Wj_Ende)).Year) continue;
                        }
                        if (header.TryGetValue("BU_DAT", out val))
                        {
                            buchung.BUCHUNGSDATUMTAG = inhalt[val].Replace("\"", "");
                            // The period fields are filled only for a parseable date; otherwise
                            // BUCHUNGSDATUMTAG keeps the raw text and the months stay unset.
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime Datum))
                            {
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                        }
                        if (header.TryGetValue("BELEG_DAT", out val))
                        {
                            buchung.BELEGDATUM = inhalt[val].Replace("\"", "");
                            // The document-date check runs only when BELEG_DAT parses; otherwise
                            // the raw text is stored unchecked.
                            if (DateTime.TryParse(buchung.BELEGDATUM, out DateTime result))
                            {
                                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag((Convert.ToDateTime(buchung.BELEGDATUM)), faktoren);
                            }
                        }
                        if (header.TryGetValue("BELEG_NR", out val))
                        {
                            buchung.BELEGNR = inhalt[val].Replace("\"", "");
                        }
                        if (header.TryGetValue("BU_TEXT", out val))
                        {
                            buchung.BUCHUNGSTEXT = inhalt[val].Replace("\"", "");
                        }
                        // SOLL and HABEN are parsed with the current culture; an empty value
                        // leaves that side at 0, and a value that does not parse throws into the
                        // row catch.
                        if (header.TryGetValue("SOLL", out val) && !string.IsNullOrEmpty(inhalt[val].Replace("\"", "")))
                        {
                            buchung.BetragSoll = Convert.ToDouble(inhalt[val].Replace("\"", ""));
                        }
                        if (header.TryGetValue("HABEN", out val) && !string.IsNullOrEmpty(inhalt[val].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(inhalt[val].Replace("\"", ""));
                        }

                        // The larger side becomes the amount; for example, Soll 0 and Haben 119
                        // give BETRAG 119. This relies on one side being zero, since the debit or
                        // credit side is kept in BetragSoll and BetragHaben.
                        if (buchung.BetragSoll >= buchung.BetragHaben) buchung.BETRAG = buchung.BetragSoll; else buchung.BETRAG = buchung.BetragHaben;
                        // A posting whose larger side is zero carries no value and is dropped
                        // before any tax posting is built.
                        if (buchung.BETRAG == 0) continue;
                        
                        if (header.TryGetValue("UST_KTO", out val))
                        {
                            Ust_Konto = inhalt[val].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Ust_Konto))
                            {
                                // The tax account goes through the posting converter. The numeric
                                // round trip then trims leading zeros, and a dotted subaccount
                                // part is cut off; for example, "1776.2" becomes "1776". An empty
                                // column leaves the tax account empty, so no tax posting follows.
                                Ust_Konto = kontenrahmen_Alt.Konverter_Konto_Buchungen(Ust_Konto, faktoren.KrWechselAktiv);
                                if (Double.TryParse(Ust_Konto, out double ktoverificator)) Ust_Konto = ktoverificator.ToString();
                                
                                string[] spalten = Ust_Konto.Split('.');
                                if (spalten.Length > 1)
                                {
                                    string[] ParseKonto = spalten;
                                    Ust_Konto = ParseKonto[0];
                                }
                            }
                        }
                        if (header.TryGetValue("VOST_KTO", out val))
                        {
                            Vst_Konto = inhalt[val].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Vst_Konto))
                            {
                                Vst_Konto = kontenrahmen_Alt.Konverter_Konto_Buchungen(Vst_Konto, faktoren.KrWechselAktiv);
                                if (Double.TryParse(Vst_Konto, out double ktoverificator)) Vst_Konto = ktoverificator.ToString();
                                
                                string[] spalten = Vst_Konto.Split('.');
                                if (spalten.Length > 1)
                                {
                                    string[] ParseKonto = spalten;
                                    Vst_Konto = ParseKonto[0];
                                }
                            }
                        }
                        if (header.TryGetValue("UST", out val))
                        {
                            Ust_Betrag = inhalt[val].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Ust_Betrag))
                            {
                                // The round trip normalises the tax amount text in the current
                                // culture; an empty value stays empty.
                                Ust_Betrag = Convert.ToString(Convert.ToDouble(Ust_Betrag));
                            }
                        }
                        if (header.TryGetValue("VOST", out val))
                        {
                            Vst_Betrag = inhalt[val].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Vst_Betrag))
                            {
                                Vst_Betrag = Convert.ToString(Convert.ToDouble(Vst_Betrag));
                            }
                        }

                        // A document link is taken only when document processing is on. BELEGLINK
                        // is set from the search string under exactly one active storage setting.
                        // For file system storage it is set only when ZalvoVo names one of two
                        // specific target programs; otherwise the link stays empty.
                        if (header.TryGetValue("BELEGVERLINKUNG", out val) && faktoren.Dokumente_Aufbereiten)
                        {
                            buchung.SuchstringBelegLink = inhalt[val].Replace("\"", "");
                            if (!string.IsNullOrEmpty(buchung.SuchstringBelegLink))
                            {
                                if (faktoren.Dokumente_Filesystem == 1)
                                {
                                    if (faktoren.ZalvoVo.ToLower() == "addison") buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                    else if (faktoren.ZalvoVo.ToLower() == "akte") buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                }
                                else if (faktoren.Dokumente_SBA == 1)
                                {
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                }
                                else if (faktoren.Dokumente_Docuware == 1)
                                {
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                }
                            }
                        }

                        // A posting that touches any of the three carry-forward accounts set in
                        // faktoren, as account or counter account, gets BUCHUNGSSL "7". Its amount
                        // moves to BetragSaldovortrag and both sides are zeroed. All other
                        // postings get "4". Conversion of KONTO or GEGENKONTO to Int64 throws into
                        // the row catch if either is not an integer.
                        if      (Convert.ToInt64(buchung.KONTO)     == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            buchung.BUCHUNGSSL      = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll      = 0.0;
                            buchung.BetragHaben     = 0.0;
                        }
                        else if (Convert.ToInt64(buchung.KONTO)     == faktoren.Neu_Skr_Sv_Deb  || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchung.BUCHUNGSSL      = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll      = 0.0;
                            buchung.BetragHaben     = 0.0;
                        }
                        else if (Convert.ToInt64(buchung.KONTO)     == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchung.BUCHUNGSSL      = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll      = 0.0;
                            buchung.BetragHaben     = 0.0;
                        }
                        else                                                                                          { buchung.BUCHUNGSSL = "4"; }

                        // The main posting is added before its tax posting, so each tax posting
                        // follows its source in ListeBuchung.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        // At most one tax posting per row: an output tax account wins, and the
                        // input tax account is used only when no output tax account is present.
                        if      (!string.IsNullOrEmpty(Ust_Konto)) { if (!string.IsNullOrEmpty(Ust_Betrag)) Buchung_Ust(Ust_Betrag, Ust_Konto, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                        else if (!string.IsNullOrEmpty(Vst_Konto)) { if (!string.IsNullOrEmpty(Vst_Betrag)) Buchung_Vst(Vst_Betrag, Vst_Konto, buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                    }
                    catch (Exception ex)
                    {
                        // Same per-row decision as the master-data imports: "OK" skips the row,
                        // anything else abandons the rest of the journal.
                        if (buchung.ErrorResult(ex, zeile).ToString() == "OK") continue;
                        else return;
                    }
                }
            }
            csvdaten.Clear();
        }
        /// <summary>
        /// Builds the output tax posting from the main posting through the Buchung(Buchung)
        /// constructor. It then sets the tax account as KONTO, keeps the source's counter account
        /// and marks both original accounts as "0".
        /// </summary>
        private void Buchung_Ust(string Ust_Betrag, string Ust_Konto, Buchung buchung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung steuerromane = new Buchung(buchung);
            steuerromane.AltKonto = "0";

            steuerromane.KONTO = Ust_Konto;
            steuerromane.GEGENKONTO = buchung.GEGENKONTO;
            steuerromane.BETRAG = Convert.ToDouble(Ust_Betrag) * -1;
            // A source posting without a counter account books the tax against the clearing
            // account from faktoren.
            if (string.IsNullOrEmpty(steuerromane.GEGENKONTO)) steuerromane.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            steuerromane.AltGegenkonto = "0";

            thirdPartyProvidersImport.ListeBuchung.Add(steuerromane);
        }
        /// <summary>
        /// Builds the input tax posting in the same way, but uses the source's KONTO as the counter
        /// account and keeps the amount positive; for example, VOST "19" gives BETRAG 19.
        /// </summary>
        private void Buchung_Vst(string Vst_Betrag, string Vst_Konto, Buchung buchung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung steuerromane = new Buchung(buchung);
            steuerromane.AltKonto = "0";
            steuerromane.AltGegenkonto = "0";

            steuerromane.KONTO = Vst_Konto;
            steuerromane.GEGENKONTO = buchung.KONTO;
            steuerromane.BETRAG = Convert.ToDouble(Vst_Betrag);
            // Falls back to the clearing account when the source's KONTO is empty, which the main
            // import only lets through if Ermitteln_Konto returned an empty value.
            if (string.IsNullOrEmpty(steuerromane.GEGENKONTO)) steuerromane.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

            thirdPartyProvidersImport.ListeBuchung.Add(steuerromane);
        }
        /// <summary>
        /// Used by every CSV read in this class, both for the chart of accounts during client
        /// detection and in all four imports; set it before those calls if the export is not UTF-8.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.UTF8;
    }
}
