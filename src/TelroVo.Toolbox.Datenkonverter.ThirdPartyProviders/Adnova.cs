/*
 * Recognises a bookkeeping export made of semicolon-separated CSV files plus an index.xml, and
 * turns it into client master data, ledger accounts, sub-accounts, journal postings and
 * trial-balance rows for the import. CanConvert judges completeness from file names alone, and
 * MandantenstammAusWirtschaftsjahr reads the company file into a single Mandantenstamm.
 * DatenEinlesen then finds the chart, journal and balance files and runs DatenfelderErmitteln
 * first, because every reader looks up its column positions by name in the dictionaries that step
 * fills. Kontenplan has to run before SaldenlisteSachkonten because it fills Dict_Beschriftungen,
 * the account-label cache that the balance reader uses. That cache lives on the instance and is
 * kept between calls.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider plugin for the conversion host. Nearly every property returns a constant, so the
    /// option set it reports never changes: postings, debtors, creditors, ledger accounts and
    /// balance lists are on; asset accounting, open-item lists, documents, free fields and prefixes
    /// are off. Only Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and encoding
    /// can be set from outside.
    /// </summary>
    public class Adnova : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed mode string reported to the host. Buchungen below emits rows with posting key "4"
        /// or "7" and hands them to Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return true; } }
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
        /// <summary>
        /// Client data is reported as checked but not enabled, so it is always part of the run and
        /// cannot be switched off.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        /// <summary>
        /// Reported as true, so the standard skip rules apply; Buchungen consults
        /// kontenrahmen_Alt.SkipKonto_Check for every account and counter account.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// The class does not override ToString, so this is the namespace-qualified type name.
        /// Callers below split it on '.' and keep the last segment as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Windows-1252 code page used for every CSV read in this class, both the company file and
        /// the three data files passed to PrepareData. It is settable, so a caller can switch it
        /// before reading.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Maps a converted account number (KONTO) to its short label. Kontenplan fills it and
        /// SaldenlisteSachkonten reads it. The first label stored for an account wins, and the map
        /// is never cleared, so entries survive across runs on the same instance.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Returns true only when, among the given paths, there is at least one file name
        /// containing each of the five markers (case-insensitive substring). For example, a set
        /// with betrieb_v.csv, journ_v.csv, ktpl_bp.csv, susa_bp.csv and index.xml gives true; drop
        /// index.xml and it gives false. An empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string betriebDatei = "betrieb_v";
            string journalDatei = "journ_v";
            string kontenplanDatei = "ktpl_bp";
            string susaDatei = "susa_bp";
            string indexDatei = "index.xml";

            bool betriebGefunden = false;
            bool journalGefunden = false;
            bool kontenplanGefunden = false;
            bool susaGefunden = false;
            bool indexGefunden = false;

            foreach (string item_FremdanbieterInfos in FremdanbieterInfos)
            {
                // FileInfo only parses the path here; reading Name does not require the file to
                // exist.
                FileInfo fileinfo = new FileInfo(item_FremdanbieterInfos);
                if (fileinfo.Name.ToLower().Contains(betriebDatei))
                {
                    betriebGefunden = true;
                }
                if (fileinfo.Name.ToLower().Contains(journalDatei))
                {
                    journalGefunden = true;
                }
                if (fileinfo.Name.ToLower().Contains(kontenplanDatei))
                {
                    kontenplanGefunden = true;
                }
                if (fileinfo.Name.ToLower().Contains(susaDatei))
                {
                    susaGefunden = true;
                }
                if (fileinfo.Name.ToLower().Contains(indexDatei))
                {
                    indexGefunden = true;
                }
            }
            // Non-short-circuit AND of all five flags; the order of the operands has no effect on
            // the result.
            return betriebGefunden & journalGefunden & susaGefunden & kontenplanGefunden & indexGefunden;
        }

        /// <summary>
        /// Names this provider answers to; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() {

                "Adnova"
        };
        }

        /// <summary>
        /// True only when ProviderName equals an entry exactly, using ordinal, case-sensitive
        /// string equality; null or any other spelling gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            foreach (string item in EmbeddedProvider())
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
        /// Builds one Mandantenstamm for the folder and returns it in a list. Every return path
        /// adds exactly one entry. Each data row of the company file overwrites the same object, so
        /// with several rows the last readable row's values win. A row that fails mapping replaces
        /// the object with an empty one.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            Analyse analyse = new Analyse();
            List<Mandantenstamm> _ListMandant = new List<Mandantenstamm>();
            FileInfo fileinfo;
            Mandantenstamm mandant = new Mandantenstamm();

            // In manual mode, FremdanbieterCheckManuell is given the mandant and its Result is
            // read right after, so that call decides the branch below. In every other mode
            // detection is taken as successful.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }

            // Failed manual check: if ErrorResult answers "OK", an entry with an empty client
            // number is returned at once. Any other answer falls through to the dtb_mandant2.csv
            // lookup at the end with the otherwise unfilled mandant.
            if (!mandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    _ListMandant.Add(mandant);
                    return _ListMandant;
                }
            }
            else
            {
                System.Collections.Generic.List<string> IndexFiles = new List<string>();
                // The whole tree is searched. Finding more than one index.xml is treated as more
                // than one export in the folder: Error_AnzahlJahre_Result gets the count and the
                // provider name, and the entry comes back with Result false and an empty client
                // number.
                IndexFiles = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (IndexFiles.Count > 1)
                {
                    mandant.Error_AnzahlJahre_Result(IndexFiles.Count, NameDerKlasse.Split('.').Last()).ToString();
                    IndexFiles.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    _ListMandant.Add(mandant);
                    return _ListMandant;
                }

                StringReader sr;
                string[] lineas;
                System.Collections.Generic.List<string> BetriebeInfo = new List<string>();
                // Only the first betrieb_v*.csv returned by the enumeration is read; any further
                // matches are ignored.
                BetriebeInfo = Directory.EnumerateFiles(PathZeitraum, "betrieb_v*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (BetriebeInfo.Count > 0)
                {
                    fileinfo = new FileInfo(BetriebeInfo.FirstOrDefault());

                    {
                        string filepath = fileinfo.FullName;

                        // The whole file is read with the class encoding, and Skip(1) drops the
                        // header row.
                        foreach (string item in File.ReadAllLines(filepath, encoding).ToList().Skip(1))
                        {
                            // The first parse honours quoted fields. If TextFieldParser throws,
                            // for example on an unbalanced quote, the line is parsed again with
                            // quote handling off, and the stray quotes are stripped per field
                            // below. An exception in the fallback parse is not caught here and
                            // leaves the method.
                            try
                            {
                                sr = new StringReader(item);
                                TextFieldParser fr = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                                fr.Delimiters = new string[] { ";" };
                                fr.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fr.HasFieldsEnclosedInQuotes = true;

                                lineas = fr.ReadFields();
                                fr.Dispose();
                                sr.Dispose(); sr = null;
                            }
                            catch (Exception)
                            {
                                sr = new StringReader(item);
                                TextFieldParser fr = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr);
                                fr.Delimiters = new string[] { ";" };
                                fr.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fr.HasFieldsEnclosedInQuotes = false;

                                lineas = fr.ReadFields();
                                fr.Dispose();
                                sr.Dispose(); sr = null;
                            }

                            try
                            {
                                // Columns are taken by fixed position. Start and end dates are
                                // read as dd.MM.yyyy: day from characters 0-1, month from 3-4,
                                // year from 6-9. A shorter value or a missing column throws and
                                // lands in the catch below.
                                mandant.Mandantennummer = lineas[0].Replace("\"", "");
                                mandant.WjBeginn = lineas[1].Replace("\"", "");
                                mandant.WjBeginnTag = mandant.WjBeginn.Substring(0, 2);
                                mandant.WjBeginnMonat = mandant.WjBeginn.Substring(3, 2);
                                mandant.WjBeginnJahr = mandant.WjBeginn.Substring(6, 4);
                                mandant.Jahr = mandant.WjBeginnJahr;
                                mandant.WjEnde = lineas[2].Replace("\"", "");
                                mandant.WjEndeTag = mandant.WjEnde.Substring(0, 2);
                                mandant.WjEndeMonat = mandant.WjEnde.Substring(3, 2);
                                mandant.WjEndeJahr = mandant.WjEnde.Substring(6, 4);
                                // Column 8 fills both the short name and Name1.
                                mandant.Kurzbezeichnung = lineas[8].Replace("\"", "");
                                mandant.Name1 = lineas[8].Replace("\"", "");
                                mandant.Name2 = lineas[9].Replace("\"", "");
                                mandant.Strasse = lineas[11].Replace("\"", "");
                                mandant.Plz = lineas[12].Replace("\"", "");
                                mandant.Ort = lineas[13].Replace("\"", "");
                                mandant.EuLand = lineas[15].Replace("\"", "");
                                mandant.Telefon1 = lineas[17].Replace("\"", "");
                                mandant.Fax = lineas[18].Replace("\"", "");
                                mandant.Email = lineas[19].Replace("\"", "");
                                // Only the exact value "14" in column 22 sets SKR to "4" and marks
                                // it as supplied; any other value leaves SKR untouched.
                                if (lineas[22].Replace("\"", "").Equals("14"))
                                {
                                    mandant.SKR = "4";
                                    mandant.SkrArt = "angeliefert";
                                }
                                mandant.Unternehmensform = lineas[29].Replace("\"", "");
                                // Slashes are removed from the tax number, so "12/345/678" becomes
                                // "12345678".
                                mandant.SteuerNummer = lineas[72].Replace("\"", "").Replace("/", string.Empty);
                                // Monthly filing is set only when column 60 contains
                                // "kalendermonat" (case-insensitive); otherwise
                                // VersteuerungsZeitraum is not changed.
                                if (lineas[60].Replace("\"", "").ToLower().Contains("kalendermonat"))
                                {
                                    mandant.VersteuerungsZeitraum = "monatlich";
                                }
                                // Records the folder of the company file and the short provider
                                // name taken from NameDerKlasse.
                                mandant.PathOriginalFibu = fileinfo.DirectoryName;
                                mandant.Provider = NameDerKlasse.Split('.').Last();
                            }
                            catch (Exception ex)
                            {
                                // The mapping error is shown to the user, and the client is reset
                                // to a fresh Mandantenstamm, so values from earlier rows are
                                // dropped and the next row starts from empty.
                                System.Windows.Forms.MessageBox.Show(ex.Message,
                                                                             "Hinweis Mandantenstamm",
                                               System.Windows.Forms.MessageBoxButtons.OK,
                                               System.Windows.Forms.MessageBoxIcon.Information);
                                mandant = new Mandantenstamm();
                            }
                        }


                    }

                }
            }

            // Any dtb_mandant2.csv under the folder is passed with the current mandant to
            // MandantenstammGespeichert. This runs on every path that reaches this point,
            // including the failed manual check.
            System.Collections.Generic.List<string> list = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (list.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, list);
            }
            _ListMandant.Add(mandant);
            return _ListMandant;

        }

        /// <summary>
        /// Entry point for the data import. It resets the balance cross-check dictionary, picks one
        /// file per kind, maps the columns from index.xml, then reads the chart of accounts, the
        /// journal and the trial balance in that order. Each file is used only when its Faktoren
        /// flag is set. If the chart is not read, Dict_Beschriftungen keeps only labels from
        /// earlier runs, and balance labels stay empty for the rest.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            FileInfo fileinfo;
            string pathKonten = string.Empty;
            string pathBuchungen = string.Empty;
            string pathSalden = string.Empty;

            // Only *.csv files anywhere below Path_Import are considered. When several files match
            // one marker, each later match overwrites the path, so the last one in enumeration
            // order is used.
            System.Collections.Generic.List<string> Liste_Dateien = Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            foreach (var item in Liste_Dateien)
            {
                fileinfo = new FileInfo(item);
                var name = fileinfo.Name.ToLower();
                // The else-if chain assigns a file to the first marker it contains, so one file is
                // never used for two kinds.
                if (name.Contains("ktpl_bp"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        pathKonten = fileinfo.FullName;
                    }

                }
                else if (name.Contains("journ_v"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungen = fileinfo.FullName;
                    }
                }
                else if (name.Contains("susa_bp"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        pathSalden = fileinfo.FullName;
                    }

                }
            }

            // Must run before the readers: it replaces the three column dictionaries. When no
            // index.xml is found they stay empty, and Buchungen and SaldenlisteSachkonten then
            // skip every row because no "Konto" column is known.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathKonten))
            {
                Kontenplan(pathKonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(pathBuchungen))
            {
                Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // A missing balance file is only reported to the user; the chart and postings read
            // above are kept.
            if (!string.IsNullOrEmpty(pathSalden))
            {
                SaldenlisteSachkonten(pathSalden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }
        /// <summary>
        /// Fills the column-name-to-position maps for chart, journal and balance list from
        /// index.xml. For each Table under Media whose URL contains a marker, the Name of each
        /// VariableLength child is stored with its zero-based position, so children Konto and
        /// Bezeichnung give Konto→0 and Bezeichnung→1. The readers rely on these positions matching
        /// the CSV column order.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();

            string indexFile = "index.xml";
            System.Collections.Generic.List<string> IndexFiles = new List<string>();
            IndexFiles = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (IndexFiles.Count > 0)
            {
                // The search may return a file in any subfolder; only the first hit is used.
                // DirectoryInfo.Parent gives that file's folder, where index.xml is then opened by
                // its fixed name.
                DirectoryInfo dirinfo = new DirectoryInfo(IndexFiles.First());
                dirinfo = dirinfo.Parent;
                if (File.Exists(Path.Combine(dirinfo.FullName, indexFile)))
                {
                    XmlDocument xdoc = new XmlDocument();
                    // With no resolver, loading does not fetch external DTDs or entities
                    // referenced by the index file.
                    xdoc.XmlResolver = null;
                    try
                    {
                        xdoc.Load(Path.Combine(dirinfo.FullName, indexFile));

                        // Matches Table elements at any depth below any Media element. One Table
                        // can feed several maps, because the three URL checks are independent ifs.
                        foreach (XmlNode item in xdoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without a URL element throws here; the outer catch then ends
                            // the whole index parse and shows its message.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ktpl_bp"))
                            {
                                XmlNode xmlnode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (XmlNode childnode in xmlnode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element, such as an XML
                                            // comment node, throws on InnerText and is skipped
                                            // without advancing index, so positions count only
                                            // named columns.
                                            datenfeld.Feld = childnode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        // A duplicate column name makes Add throw. The outer catch
                                        // then moves on to the next Table, and the remaining
                                        // columns of this one are lost. If a second table matches
                                        // the same marker, its first name is already present, so
                                        // that table is ignored and the first table wins.
                                        thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, index);
                                        index += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journ_v"))
                            {
                                XmlNode xmlnode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (XmlNode childnode in xmlnode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = childnode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        // Same position scheme as the chart map: children without
                                        // Name are skipped without advancing the position, and
                                        // duplicate names drop the rest of the table.
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, index);
                                        index += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susa_bp"))
                            {
                                XmlNode xmlnode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (XmlNode childnode in xmlnode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = childnode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        // Same scheme for the balance list. Here the catch is
                                        // empty, so a failure simply ends this table's columns.
                                        thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(datenfeld.Feld, index);
                                        index += 1;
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
                        // Any load or XPath failure ends the parse at this point. Entries already
                        // added stay in the maps, and DatenEinlesen still calls the readers
                        // afterwards.
                        System.Windows.Forms.MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                            "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                            Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                            "Index.xml",
                            System.Windows.Forms.MessageBoxButtons.OK,
                            System.Windows.Forms.MessageBoxIcon.Error);
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(
                        "Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                        "DatenfelderErmitteln",
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Error);
                }
                // The list is cleared only after the index file has been handled.
                IndexFiles.Clear();
            }
        }

        /// <summary>
        /// Reads the chart of accounts through Faktoren.PrepareData, splitting on ';' with the
        /// class encoding and skipping the header. Each row becomes a Sachkonto dated at Wj_Beginn,
        /// and sometimes also an Unterkonto. Both lists are then sorted numerically.
        /// Dict_Beschriftungen is filled for the balance reader.
        /// </summary>
        private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Collections.Generic.List<string[]> _List = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int index = 0;
            foreach (var item_Line in _List.Skip(1))
            {
                index += 1;
                Sachkonto _Sachkonto = new Sachkonto();
                Unterkonto _Unterkonto = new Unterkonto();
                try
                {
                    _Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    _Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    {
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Konto", out int value))
                        {
                            // Quotes are stripped. A numeric value is normalised through double,
                            // so "001200" becomes "1200"; non-numeric text is kept as it is.
                            _Sachkonto.AltKonto = item_Line[value].Replace("\"", "");

                            if (double.TryParse(_Sachkonto.AltKonto, out double account))
                            {
                                _Sachkonto.AltKonto = account.ToString();
                            }
                            // The normalised number is converted through kontenrahmen_Alt. A
                            // non-numeric result is never added: without a chart change it is
                            // flagged Abgelehnt and collected in the static
                            // Liste_Hinweis_Konten_Sachkonten, and with a chart change it is
                            // dropped silently.
                            _Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_Sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (double.TryParse(_Sachkonto.KONTO, out double _Account_Search))
                            {
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    _Sachkonto.Abgelehnt = true;

                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(_Sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out value))
                        {
                            _Sachkonto.KURZBEZ = item_Line[value].Replace("\"", ""); ;
                            _Sachkonto.BEZEICHNUNG = item_Line[value].Replace("\"", ""); ;
                            // A converted number containing '.' is split: "1200.1" keeps "1200" as
                            // the main account and passes "1" to UnterkontoSachkontoErmitteln
                            // together with the label. The main account's labels are then cleared.
                            // The split only happens when a Bezeichnung column is mapped.
                            string[] EntsprechendSplit = _Sachkonto.KONTO.Split('.');

                            if (EntsprechendSplit.Length > 1)
                            {
                                _Sachkonto.KONTO = EntsprechendSplit[0];
                                _Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, EntsprechendSplit[1], _Sachkonto.BEZEICHNUNG, EntsprechendSplit[0]);

                                _Sachkonto.KURZBEZ = "";
                                _Sachkonto.BEZEICHNUNG = "";

                            }
                        }

                        // When a Konto column is mapped, non-numeric numbers were already skipped
                        // above, so this guard matters for the split result or when no Konto
                        // column is mapped.
                        if (double.TryParse(_Sachkonto.KONTO, out double konto))
                        {
                            _Sachkonto.Sachkonto_Nummern_Erweitern(_Sachkonto, faktoren);
                        }

                        // Fixed overrides compared against the normalised original number, not the
                        // converted one: for target chart "3" the old accounts 1410 and 1610, and
                        // for "4" the old accounts 1210 and 3310, get KONTENART "0" and SATZART
                        // "KA".
                        if ((faktoren.Skr_Neu == "3") && (_Sachkonto.AltKonto.ToLower() == "1410"))
                        {
                            _Sachkonto.KONTENART = "0";
                            _Sachkonto.SATZART = "KA";
                        }
                        else if ((faktoren.Skr_Neu == "3") && (_Sachkonto.AltKonto.ToLower() == "1610"))
                        {
                            _Sachkonto.KONTENART = "0";
                            _Sachkonto.SATZART = "KA";
                        }
                        if ((faktoren.Skr_Neu == "4") && (_Sachkonto.AltKonto.ToLower() == "1210"))
                        {
                            _Sachkonto.KONTENART = "0";
                            _Sachkonto.SATZART = "KA";
                        }
                        else if ((faktoren.Skr_Neu == "4") && (_Sachkonto.AltKonto.ToLower() == "3310"))
                        {
                            _Sachkonto.KONTENART = "0";
                            _Sachkonto.SATZART = "KA";
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(_Sachkonto);
                        // A fresh Unterkonto is added only when its SATZARTUKTO reads "UK"; the
                        // call in the split branch is the only place here that can set it.
                        if (_Unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(_Unterkonto);
                        }

                        // The first label stored for an account wins. For split accounts the
                        // stored label is empty because KURZBEZ was cleared above.
                        if (!Dict_Beschriftungen.ContainsKey(_Sachkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(_Sachkonto.KONTO, _Sachkonto.KURZBEZ);
                        }
                    }
                }

                catch (Exception ex)
                {
                    // ErrorResult gets the exception and the data-row number (1-based, header
                    // excluded). "OK" continues with the next row; any other answer leaves the
                    // method, skipping the sorts below.
                    if (_Sachkonto.ErrorResult(ex, index).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            _List.Clear();
            // Numeric sort on KONTO. A non-numeric KONTO makes Convert.ToInt64 throw here, outside
            // the row-level catch.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        /// <summary>
        /// Turns each journal row into one Buchung and hands all of them to Buchungen_Einzeln_BSL4.
        /// A row is skipped when no Konto column is mapped, when the account or counter account is
        /// on the skip list, or when its amount is zero. A rejected account or counter account goes
        /// to the static hint list instead.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Collections.Generic.List<Buchung> _List = new System.Collections.Generic.List<Buchung>();
            System.Collections.Generic.List<string[]> _Fileline = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int index = 0;
            foreach (var item_Line in _Fileline.Skip(1))
            {
                index += 1;
                Buchung _Buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();
                bool Soll_Haben = false;
                double _SollBetrag_Saldenvortrag = 0;
                double _HabenBetrag_Saldenvortrag = 0;

                try
                {
                    {
                        _Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;


                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out int value))
                        {
                            _Buchung.AltKonto = item_Line[value].Replace("\"", "");

                            if (double.TryParse(_Buchung.AltKonto, out double account))
                            {
                                _Buchung.AltKonto = account.ToString();
                            }

                            // The skip check uses the Int64 string of a numeric account ("1200"
                            // stays "1200"). A fractional value makes Convert.ToInt64 throw, which
                            // is handled by the row's catch.
                            bool kontoSkip = false;
                            if (double.TryParse(_Buchung.AltKonto, out account))
                            {
                                kontoSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_Buchung.AltKonto).ToString());
                            }
                            else
                            {
                                kontoSkip = kontenrahmen_Alt.SkipKonto_Check(_Buchung.AltKonto);
                            }
                            if (kontoSkip)
                            {
                                continue;
                            }


                            // Ermitteln_Konto works out KONTO from the account, the chart and the
                            // row's Unterkonto. When it sets Abgelehnt, the row goes to
                            // Liste_Hinweis_Konten_Buchungen and is not posted.
                            _Buchung.KONTO = _Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();
                            if (_Buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_Buchung);
                                continue;
                            }
                        }
                        else
                        {
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buch_Nr", out value))
                        {
                            // The booking number also serves as SortNumber; when no Buch_Nr column
                            // is mapped, SortNumber stays empty.
                            _Buchung.Buchungssatznummer = item_Line[value].Replace("\"", "");
                            _Buchung.SortNumber = _Buchung.Buchungssatznummer;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out value))
                        {
                            _Buchung.AltGegenkonto = item_Line[value].Replace("\"", "");
                            // An empty counter account, or a row without a booking number, gets
                            // Neu_Skr_VerrechnungsKonto. That substitute then goes through the
                            // same normalisation, skip check and conversion as any other counter
                            // account.
                            if (_Buchung.AltGegenkonto == string.Empty)
                            {
                                _Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            }

                            if (string.IsNullOrEmpty(_Buchung.SortNumber))
                            {
                                _Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            }


                            if (double.TryParse(_Buchung.AltGegenkonto, out double account2))
                            {
                                _Buchung.AltGegenkonto = account2.ToString();
                            }

                            bool gkontoSkip = false;
                            if (double.TryParse(_Buchung.AltGegenkonto, out account2))
                            {
                                gkontoSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_Buchung.AltGegenkonto).ToString());
                            }
                            else
                            {
                                gkontoSkip = kontenrahmen_Alt.SkipKonto_Check(_Buchung.AltGegenkonto);
                            }
                            if (gkontoSkip)
                            {
                                continue;
                            }

                            _Buchung.GEGENKONTO = _Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();
                            // When the counter account is rejected, it is copied into AltKonto and
                            // KONTO so the hint list shows the number that failed.
                            if (_Buchung.Abgelehnt)
                            {
                                _Buchung.AltKonto = _Buchung.AltGegenkonto;
                                _Buchung.KONTO = _Buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_Buchung);
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg_Datum", out value))
                        {
                            // The voucher date is expected as yyyyMMdd: year from characters 0-3,
                            // month from 4-5, day from 6-7, rebuilt as day.month.year. Its month
                            // becomes WjMonat, which BuchungsMonat maps to the posting date. That
                            // date is then parsed again to fill KaldenderJahrMonat and
                            // KaldenderJahrJahr.
                            string Dateninhalt = item_Line[value].Replace("\"", "");
                            if (Dateninhalt.Length == 8)
                            {
                                string Jahr = Dateninhalt.Substring(0, 4);
                                string Monat = Dateninhalt.Substring(4, 2);
                                string Tag = Dateninhalt.Substring(6, 2);
                                _Buchung.BELEGDATUM = Tag + "." + Monat + "." + Jahr;


                                _Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(_Buchung.BELEGDATUM), faktoren);
                                _Buchung.WjMonat = Convert.ToInt32(Monat);

                                _Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_Buchung.WjMonat)).ToShortDateString();
                                _Buchung.KaldenderJahrMonat = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                _Buchung.KaldenderJahrJahr = DateTime.Parse(_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                // A date of any other length only shows a message; the row
                                // continues without voucher or posting date.
                                System.Windows.Forms.MessageBox.Show("Fehler Belegdatum");
                            }

                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg_Nr", out value))
                        {
                            _Buchung.BELEGNR = item_Line[value].Replace("\"", "");
                        }

                        // Opening-balance columns: any non-empty value sets Soll_Haben, and the
                        // amount is debit minus credit, each rounded to cents. Debit 150.00 with
                        // empty credit gives 150; credit 80 alone gives -80.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll_Saldo_Anfang", out value))
                        {
                            if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                            {
                                _SollBetrag_Saldenvortrag = Math.Round(Convert.ToDouble(item_Line[value].Replace("\"", "")), 2);
                                Soll_Haben = true;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben_Saldo_Anfang", out value))
                        {
                            if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                            {
                                _HabenBetrag_Saldenvortrag = Math.Round(Convert.ToDouble(item_Line[value].Replace("\"", "")), 2);
                                Soll_Haben = true;
                            }
                        }
                        _Buchung.BETRAG = Math.Round((_SollBetrag_Saldenvortrag - _HabenBetrag_Saldenvortrag), 2);

                        // Only when the opening amount is zero are the regular Soll and Haben
                        // columns used: Soll 100 with empty Haben gives 100, Haben 45.5 alone
                        // gives -45.5. A result of zero drops the row. Equal opening debit and
                        // credit lead here too, yet Soll_Haben stays true.
                        if (_Buchung.BETRAG == 0)
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out value))
                            {
                                if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                                {
                                    _Buchung.BetragSoll = Math.Round(Convert.ToDouble(item_Line[value].Replace("\"", "")), 2);
                                }
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out value))
                            {
                                if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                                {
                                    _Buchung.BetragHaben = Math.Round(Convert.ToDouble(item_Line[value].Replace("\"", "")), 2);
                                }
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Vorzeichenumkehr_Knz", out value))
                            {
                                // The sign-reversal flag is stored as read; BETRAG below is
                                // computed without it.
                                _Buchung.BetragVorzeichen = item_Line[value].Replace("\"", ""); ;
                            }

                            _Buchung.BETRAG = Math.Round((_Buchung.BetragSoll - _Buchung.BetragHaben), 2);
                            if (_Buchung.BETRAG == 0) continue;
                        }


                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle_I", out value))
                        {
                            // The raw cost centre goes to both the posting and counter side. When
                            // the old chart's Dict_Kost1 maps it, the mapped value replaces both.
                            _Buchung.KOST1 = item_Line[value].Replace("\"", string.Empty);
                            _Buchung.GKOST1 = item_Line[value].Replace("\"", string.Empty);

                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(_Buchung.KOST1))
                            {
                                _Buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[_Buchung.KOST1];
                                _Buchung.GKOST1 = _Buchung.KOST1;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle_II", out value))
                        {
                            // Same rule for the second cost centre, using Dict_Kost2.
                            _Buchung.KOST2 = item_Line[value].Replace("\"", string.Empty);
                            _Buchung.GKOST2 = item_Line[value].Replace("\"", string.Empty);

                            if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(_Buchung.KOST2))
                            {
                                _Buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[_Buchung.KOST2];
                                _Buchung.GKOST2 = _Buchung.KOST2;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Menge_Stueck", out value))
                        {
                            _Buchung.KOSTMENGE = item_Line[value].Replace("\"", string.Empty);
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchtext", out value))
                        {
                            // Quotes are removed and every ';' becomes '-', so no semicolon
                            // remains in the booking text.
                            _Buchung.BUCHUNGSTEXT = item_Line[value].Replace("\"", "").Replace(";", "-");
                        }

                        // Rows with an opening-balance value get posting key "7" and carry BETRAG
                        // as BetragSaldovortrag. The counter account is Neu_Skr_Sv_Sach for a
                        // ledger account up to Neu_Skr_Bis_Sachkonten; above it, Neu_Skr_Sv_Deb
                        // for a KONTO in the debtor range and Neu_Skr_Sv_Kred otherwise. A
                        // non-numeric KONTO makes Convert.ToInt64 throw.
                        if (Soll_Haben)
                        {
                            if (Convert.ToInt64(_Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                _Buchung.BUCHUNGSSL = "7";
                                _Buchung.BetragSaldovortrag = _Buchung.BETRAG;
                                _Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (Convert.ToInt64(_Buchung.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                _Buchung.BUCHUNGSSL = "7";
                                _Buchung.BetragSaldovortrag = _Buchung.BETRAG;
                                _Buchung.GEGENKONTO = (Convert.ToInt64(_Buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(_Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren ? faktoren.Neu_Skr_Sv_Deb : faktoren.Neu_Skr_Sv_Kred).ToString();
                            }
                        }
                        else
                        {
                            //Standardbuchung (ohne Saldenvortrag)
                            _Buchung.BUCHUNGSSL = "4";
                        }
                        _List.Add(_Buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Same contract as in Kontenplan: "OK" skips this row, anything else leaves
                    // the method before the rows are handed on.
                    if (_Buchung.ErrorResult(ex, index).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            _Fileline.Clear();
            // Postings are passed on only after the whole file has been read without an abort.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(_List, faktoren);
        }

        /// <summary>
        /// Reads the trial balance. Each row becomes a Saldo dated at Wj_Ende, with the clearing
        /// account as counter account. Rows that convert to the same account are merged into the
        /// first Saldo for it. Dict_Abgleich_Saldenliste keeps the running end balance per account,
        /// and the list is finally sorted numerically.
        /// </summary>
        private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Collections.Generic.List<string[]> _List = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int index = 0;
            foreach (var item_Line in _List.Skip(1))
            {
                Saldo _Saldo = new Saldo();
                string _BilanzwertKNZ = string.Empty;

                index += 1;
                try
                {
                    _Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    _Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    _Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    {
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out int value))
                        {
                            // Normalised and converted like a chart account, but without any
                            // rejection. Only the part before '.' is kept, so "1200.1" posts to
                            // "1200" and sub-account balances merge into the main account. A
                            // non-numeric result throws at Convert.ToInt64 and goes to the row's
                            // catch.
                            _Saldo.AltKonto = item_Line[value].Replace("\"", "");
                            if (double.TryParse(_Saldo.AltKonto, out double account))
                            {
                                _Saldo.AltKonto = account.ToString();
                            }
                            _Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_Saldo.AltKonto, faktoren.KrWechselAktiv);
                            string[] SplitKontoKonvertiert = _Saldo.KONTO.Split('.');
                            if (SplitKontoKonvertiert.Length > 1)
                            {
                                _Saldo.KONTO = SplitKontoKonvertiert[0];
                            }
                            _Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(_Saldo.KONTO), _Saldo.AltKonto, faktoren);
                        }
                        else
                        {
                            continue;
                        }


                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Bilanzwert_Knz", out value))
                        {
                            _BilanzwertKNZ = item_Line[value].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Eroeffnungsbilanzwert", out value))
                        {
                            if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                            {
                                // An opening value flagged "h" (case-insensitive) is negated. A
                                // negative result goes to EbHaben as its absolute value, anything
                                // else to EbSoll: 500 with "H" gives EbSaldo -500 and EbHaben 500.
                                _Saldo.EbSaldo = Convert.ToDouble(item_Line[value].Replace("\"", ""));
                                if (_BilanzwertKNZ.ToLower() == "h")
                                {
                                    _Saldo.EbSaldo = _Saldo.EbSaldo * (-1);
                                }
                                if (_Saldo.EbSaldo < 0)
                                {
                                    _Saldo.EbHaben = _Saldo.EbSaldo * (-1);
                                }
                                else
                                {
                                    _Saldo.EbSoll = _Saldo.EbSaldo;
                                }
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Soll", out value))
                        {
                            if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                            {
                                // The year's debit and credit totals are stored in the period-12
                                // fields, then rounded to cents as JvkzSoll and JvkZHaben.
                                _Saldo.Soll12 = Convert.ToDouble(item_Line[value].Replace("\"", ""));
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Haben", out value))
                        {
                            if (!string.IsNullOrEmpty(item_Line[value].Replace("\"", "")))
                            {
                                _Saldo.Haben12 = Convert.ToDouble(item_Line[value].Replace("\"", ""));
                            }
                        }

                        _Saldo.JvkzSoll = Math.Round(_Saldo.Soll12, 2);
                        _Saldo.JvkZHaben = Math.Round(_Saldo.Haben12, 2);

                        // Rows with zero opening value, zero debit and zero credit are dropped.
                        if ((_Saldo.JvkzSoll == 0) & (_Saldo.JvkZHaben == 0) & (_Saldo.EbSaldo == 0))
                        {
                            continue;
                        }

                        // Movement is debit minus credit, and the end balance is opening plus
                        // movement: EbSaldo -500, Soll 300 and Haben 100 give 200 and -300.
                        _Saldo.JahrBewegung = Math.Round((_Saldo.JvkzSoll - _Saldo.JvkZHaben), 2);
                        _Saldo.EndSaldo = Math.Round((_Saldo.EbSaldo + _Saldo.JahrBewegung), 2);

                        string Bez = string.Empty;
                        // The label comes from the chart read by Kontenplan; it is empty when the
                        // chart was not read or the converted number differs.
                        if (Dict_Beschriftungen.ContainsKey(_Saldo.KONTO))
                        {
                            Bez = Dict_Beschriftungen[_Saldo.KONTO];
                        }
                        _Saldo.BEZEICHNUNG = Bez;

                        // The first row for an account is stored. Later rows add their EndSaldo to
                        // the dictionary and all amount fields to the stored Saldo, so rows ending
                        // at 100 and -30 leave 70 in both. Label and dates stay those of the first
                        // row.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(_Saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(_Saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(_Saldo.KONTO, _Saldo.EndSaldo);
                        }
                        else
                        {

                            double _SummierteAbweichung = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[_Saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[_Saldo.KONTO] = _SummierteAbweichung + (_Saldo.EndSaldo);
                            Saldo saldo = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == _Saldo.KONTO);

                            if (saldo != null)
                            {
                                saldo.EbSoll += _Saldo.EbSoll;
                                saldo.EbHaben += _Saldo.EbHaben;
                                saldo.EbSaldo += _Saldo.EbSaldo;
                                saldo.JvkzSoll += _Saldo.JvkzSoll;
                                saldo.JvkZHaben += _Saldo.JvkZHaben;
                                saldo.JahrBewegung += _Saldo.JahrBewegung;

                                saldo.EndSaldo += _Saldo.EndSaldo;

                                saldo.Soll01 += _Saldo.Soll01;
                                saldo.Soll02 += _Saldo.Soll02;
                                saldo.Soll03 += _Saldo.Soll03;
                                saldo.Soll04 += _Saldo.Soll04;
                                saldo.Soll05 += _Saldo.Soll05;
                                saldo.Soll06 += _Saldo.Soll06;
                                saldo.Soll07 += _Saldo.Soll07;
                                saldo.Soll08 += _Saldo.Soll08;
                                saldo.Soll09 += _Saldo.Soll09;
                                saldo.Soll10 += _Saldo.Soll10;
                                saldo.Soll11 += _Saldo.Soll11;
                                saldo.Soll12 += _Saldo.Soll12;
                                saldo.Soll13 += _Saldo.Soll13;
                                saldo.Soll14 += _Saldo.Soll14;

                                saldo.Haben01 += _Saldo.Haben01;
                                saldo.Haben02 += _Saldo.Haben02;
                                saldo.Haben03 += _Saldo.Haben03;
                                saldo.Haben04 += _Saldo.Haben04;
                                saldo.Haben05 += _Saldo.Haben05;
                                saldo.Haben06 += _Saldo.Haben06;
                                saldo.Haben07 += _Saldo.Haben07;
                                saldo.Haben08 += _Saldo.Haben08;
                                saldo.Haben09 += _Saldo.Haben09;
                                saldo.Haben10 += _Saldo.Haben10;
                                saldo.Haben11 += _Saldo.Haben11;
                                saldo.Haben12 += _Saldo.Haben12;
                                saldo.Haben13 += _Saldo.Haben13;
                                saldo.Haben14 += _Saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Same contract as the other readers: "OK" skips the row, anything else leaves
                    // the method before the sort.
                    if (_Saldo.ErrorResult(ex, index).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            _List.Clear();

            // Numeric sort on KONTO. A non-numeric KONTO makes Convert.ToInt64 throw here, outside
            // the row-level catch.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

    }
}
