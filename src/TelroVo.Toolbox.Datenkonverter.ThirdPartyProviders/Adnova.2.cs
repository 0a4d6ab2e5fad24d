/*
 * Detects and imports one provider's bookkeeping export, made of semicolon-separated CSV files
 * whose names contain fixed fragments plus an index.xml that lists each file's column names.
 * CanConvert checks that all five expected files are present. MandantenstammAusWirtschaftsjahr
 * reads the client master record and fiscal year from the betrieb_v file. DatenEinlesen then picks
 * the ledger, journal and balance files, has DatenfelderErmitteln map column names to positions,
 * and runs Kontenplan, Buchungen and SaldenlisteSachkonten in that order. The order matters
 * because Kontenplan fills the label dictionary that the balance reader takes its account labels
 * from.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider through fixed capability flags and the read routines below;
    /// the instance keeps one dictionary across calls, so reusing an object carries state from an
    /// earlier import into the next.
    /// </summary>
    public class Adnova : IThirdPartyProvider
    {
        /// <summary>
        /// Constant value; every instance reports the same string and it cannot be set.
        /// </summary>
        public string Aufbereitungsart
        { get { return "BSL 4"; } }

        /// <summary>
        /// Plain settable flag with no logic attached in this class.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        /// <summary>
        /// Settable, unlike the neighbouring Verwaltung flags, which are fixed by their getters.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Constant flags without setters, paired per data area as Enabled and Checked; Mandant is
        /// the only area reported as checked while not enabled, and Anlagenbuchhaltung and OpListen
        /// are both off.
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
        /// Constant off; nothing in this class reads documents.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Prefix handling is switched off entirely: every prefix flag is false and both prefix
        /// values are zero.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Defaults to code page 1252 and is used for every file this class reads, the betrieb_v
        /// lines as well as the rows from Faktoren.PrepareData, so it must be set before reading
        /// starts if another encoding is needed.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Object.ToString is not overridden in this class, so this yields the full
        /// namespace-qualified type name; callers below keep only the part after the last dot,
        /// which is the bare class name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Returns true only if each of the five name fragments occurs in at least one of the given
        /// file names. Matching is case-insensitive and by substring, so a name such as
        /// "journ_v_export.csv" counts for the journal. An empty list gives false, and extra
        /// unrelated files do not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Datei_Adnova_Mandantenstamm = "betrieb_v";
            string Datei_Adnova_Buchungen = "journ_v";

            // Selection Konten
            string Datei_Adnova_Kontenplan = "ktpl_bp";

            string Datei_Adnova_Salden_SaKo = "susa_bp";
            string Datei_Adnova_index = "index.xml";

            bool result_Mandanten = false;
            bool result_Buchungen = false;
            bool result_Kontenplan = false;
            bool result_Saldenliste = false;
            bool result_XML = false;

            // Only FileInfo.Name is tested, never the directory part, and one file may set several
            // flags if its name contains several fragments.
            foreach (string aktuellerPfad in FremdanbieterInfos)
            {
                FileInfo file = new FileInfo(aktuellerPfad);
                if (file.Name.ToLower().Contains(Datei_Adnova_Mandantenstamm))
                {
                    result_Mandanten = true;
                }
                if (file.Name.ToLower().Contains(Datei_Adnova_Buchungen))
                {
                    result_Buchungen = true;
                }
                if (file.Name.ToLower().Contains(Datei_Adnova_Kontenplan))
                {
                    result_Kontenplan = true;
                }
                if (file.Name.ToLower().Contains(Datei_Adnova_Salden_SaKo))
                {
                    result_Saldenliste = true;
                }
                if (file.Name.ToLower().Contains(Datei_Adnova_index))
                {
                    result_XML = true;
                }
            }
            // The non-short-circuit & gives the same result as && here, because all five operands
            // are already computed booleans.
            return result_Mandanten & result_Buchungen & result_Saldenliste & result_Kontenplan & result_XML;
        }

        /// <summary>
        /// Builds a new one-element list on each call, so a caller that changes the returned list
        /// does not affect later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> EmbeddedProvider = new List<string>() { "Adnova" };

            return EmbeddedProvider;
        }

        /// <summary>
        /// Returns true only when ProviderName equals an entry of EmbeddedProvider exactly, with
        /// case-sensitive comparison; null or any other spelling yields false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            EmbeddedProvider();

            foreach (string itemTemp in EmbeddedProvider())
            {
                if (itemTemp == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns a one-element list holding the client master record for the period folder
        /// PathZeitraum. In manual mode FremdanbieterCheckManuell decides Result, while any other
        /// ErkennungArt treats the folder as accepted. An accepted folder is read from the first
        /// betrieb_v*.csv found at any depth, then dtb_mandant2.csv, if present, goes to
        /// MandantenstammGespeichert. The faktoren argument is not used in this method.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse Analyse_Import = new Analyse();
            List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();
            FileInfo file;

            // One record is filled in place and returned on every path, either with data or with
            // an empty client number as an error marker.
            Mandantenstamm Mandantenstamm = new Mandantenstamm();

            if (ErkennungArt == "manuell")
            {
                Analyse_Import.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
            }
            else
            {
                Mandantenstamm.Result = true;
            }

            // A rejected manual check returns an empty client number when ErrorResult answers
            // "OK"; for any other answer control falls through to the dtb_mandant2.csv step at the
            // end of the method, with the record as the manual check left it.
            if (!Mandantenstamm.Result)
            {
                if (Analyse_Import.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm.Mandantennummer = string.Empty;
                    MandantenstammListe.Add(Mandantenstamm);
                    return MandantenstammListe;
                }
            }
            else
            {
                List<string> FNamesIndexXML = new List<string>();
                FNamesIndexXML = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // More than one index.xml below the folder means several exports; their count goes
                // to Error_AnzahlJahre_Result, and the record returns with Result false and no
                // client number.
                if (FNamesIndexXML.Count > 1)
                {
                    Mandantenstamm.Error_AnzahlJahre_Result(FNamesIndexXML.Count, NameDerKlasse.Split('.').Last()).ToString();
                    FNamesIndexXML.Clear();
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamm.Result = false;
                    MandantenstammListe.Add(Mandantenstamm);
                    return MandantenstammListe;
                }

                StringReader reader;

                List<string> FNamesDatenMandanten = new List<string>();
                // Only the first matching file is read. Its first line is skipped as header and
                // every later line writes into the same record, so the last row read decides the
                // final values.
                FNamesDatenMandanten = Directory.EnumerateFiles(PathZeitraum, "betrieb_v*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (FNamesDatenMandanten.Count > 0)
                {
                    file = new FileInfo(FNamesDatenMandanten.FirstOrDefault());
                    string fileName = file.FullName;

                    List<string> fileNameData = new List<string>();
                    List<string> fileNameDataRead = File.ReadAllLines(fileName, encoding).ToList();
                    foreach (var item in fileNameDataRead.Skip(1))
                    {
                        string[] parts;
                        // Each line gets its own TextFieldParser, first with quote handling; if
                        // that throws, for example on an unbalanced quote, the line is parsed
                        // again with quotes kept as plain characters, which is why quotes are also
                        // stripped from each field below.
                        try
                        {
                            reader = new StringReader(item);
                            TextFieldParser parser = new TextFieldParser(reader);
                            parser.Delimiters = new string[] { ";" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = true;
                            parts = parser.ReadFields();
                            parser.Dispose();
                            reader.Dispose(); reader = null;

                        }
                        catch (Exception)
                        {
                            reader = new StringReader(item);
                            TextFieldParser parser = new TextFieldParser(reader);
                            parser.Delimiters = new string[] { ";" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = false;
                            parts = parser.ReadFields();
                            parser.Dispose();
                            reader.Dispose(); reader = null;
                        }

                        try
                        {
                            // Fields are taken by fixed positions up to index 72, so a row with
                            // fewer fields throws and lands in the catch below.
                            Mandantenstamm.Mandantennummer = parts[0].Replace("\"", "");
                            Mandantenstamm.WjBeginn = parts[1].Replace("\"", "");
                            // The dates are cut by position and assume a dd.mm.yyyy layout:
                            // characters 0–1 give the day, 3–4 the month and 6–9 the year. The
                            // start year also becomes Jahr.
                            Mandantenstamm.WjBeginnTag = Mandantenstamm.WjBeginn.Substring(0, 2);
                            Mandantenstamm.WjBeginnMonat = Mandantenstamm.WjBeginn.Substring(3, 2);
                            Mandantenstamm.WjBeginnJahr = Mandantenstamm.WjBeginn.Substring(6, 4);
                            Mandantenstamm.Jahr = Mandantenstamm.WjBeginnJahr;

                            Mandantenstamm.WjEnde = parts[2].Replace("\"", "");
                            Mandantenstamm.WjEndeTag = Mandantenstamm.WjEnde.Substring(0, 2);
                            Mandantenstamm.WjEndeMonat = Mandantenstamm.WjEnde.Substring(3, 2);
                            Mandantenstamm.WjEndeJahr = Mandantenstamm.WjEnde.Substring(6, 4);

                            // Column 8 feeds both the short name and Name1.
                            Mandantenstamm.Kurzbezeichnung = parts[8].Replace("\"", "");
                            Mandantenstamm.Name1 = parts[8].Replace("\"", "");
                            Mandantenstamm.Name2 = parts[9].Replace("\"", "");
                            Mandantenstamm.Strasse = parts[11].Replace("\"", "");
                            Mandantenstamm.Plz = parts[12].Replace("\"", "");
                            Mandantenstamm.Ort = parts[13].Replace("\"", "");
                            Mandantenstamm.EuLand = parts[15].Replace("\"", "");
                            Mandantenstamm.Telefon1 = parts[17].Replace("\"", "");
                            Mandantenstamm.Fax = parts[18].Replace("\"", "");
                            Mandantenstamm.Email = parts[19].Replace("\"", "");

                            // Only the value "14" in column 22 sets SKR and SkrArt; any other
                            // value leaves both at whatever the record already held.
                            if (parts[22].Replace("\"", "").Equals("14"))
                            {
                                Mandantenstamm.SKR = "4";
                                Mandantenstamm.SkrArt = "angeliefert";
                            }

                            Mandantenstamm.Unternehmensform = parts[29].Replace("\"", "");
                            // Slashes are removed from the tax number, leaving only the remaining
                            // characters joined together.
                            Mandantenstamm.SteuerNummer = parts[72].Replace("\"", "").Replace("/", string.Empty);

                            // A value containing "kalendermonat", in any letter case, sets
                            // monthly; otherwise VersteuerungsZeitraum is left unchanged.
                            if (parts[60].Replace("\"", "").ToLower().Contains("kalendermonat"))

                            {
                                Mandantenstamm.VersteuerungsZeitraum = "monatlich";
                            }
                            Mandantenstamm.PathOriginalFibu = file.DirectoryName;
                            // Bare class name, taken from the text after the last dot of
                            // NameDerKlasse.
                            Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                        catch (Exception ex)
                        {
                            // A failing row is reported and the record is replaced by a new
                            // instance, which discards what earlier rows and the Result assignment
                            // put into the old one; later rows can refill it.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            Mandantenstamm = new Mandantenstamm();
                        }
                    }
                }

                List<string> FNamesKontenrahmen = new List<string>();
                // dtb_mandant2.csv is searched at any depth, and when several exist the whole list
                // is handed to MandantenstammGespeichert.
                FNamesKontenrahmen = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                if (FNamesKontenrahmen.Count > 0)
                {
                    Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, FNamesKontenrahmen);
                }
                MandantenstammListe.Add(Mandantenstamm);
                return MandantenstammListe;
            }

            // Reached only after a rejected manual check whose ErrorResult answer was not "OK".
            List<string> FNamesKontenrahmen2 = new List<string>();
            FNamesKontenrahmen2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (FNamesKontenrahmen2.Count > 0)
            {
                Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, FNamesKontenrahmen2);
            }
            MandantenstammListe.Add(Mandantenstamm);
            return MandantenstammListe;
        }

        /// <summary>
        /// Selects the input files under faktoren.Path_Import and runs the readers.
        /// Dict_Abgleich_Saldenliste is reset first so balances from an earlier run are not added
        /// onto.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            FileInfo file;
            string FPathKontenplan = string.Empty;
            string FPathBewegungsdaten = string.Empty;
            string FPathSaldenliste = string.Empty;

            // Each file goes to the first matching fragment in this else-if chain, and only when
            // that area's flag in faktoren is set; if several files match one fragment, the last
            // one enumerated wins.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                file = new FileInfo(item);
                var NameFile = file.Name.ToLower();
                if (NameFile.Contains("ktpl_bp"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        FPathKontenplan = file.FullName;
                    }
                }
                else if (NameFile.Contains("journ_v"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        FPathBewegungsdaten = file.FullName;
                    }
                }
                else if (NameFile.Contains("susa_bp"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        FPathSaldenliste = file.FullName;
                    }
                }
            }

            // The column maps must exist before any reader runs, because every reader looks its
            // columns up in them by name.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // An empty path, from a missing file or an unchecked area, skips that reader silently;
            // only the balance list reports its absence.
            if (!string.IsNullOrEmpty(FPathKontenplan))
            {
                // Runs before SaldenlisteSachkonten because it fills Dict_Beschriftungen with the
                // labels the balance rows take.
                Kontenplan(FPathKontenplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(FPathBewegungsdaten))
            {
                Buchungen(FPathBewegungsdaten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(FPathSaldenliste))
            {
                SaldenlisteSachkonten(FPathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Rebuilds the three column maps from index.xml. For each Table whose URL contains a file
        /// fragment, each child of VariableLength that has a Name gets the next index counting up
        /// from 0, so children named Konto and Bezeichnung map to 0 and 1.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();

            string Index_XML = "index.xml";
            List<string> FNamesIndexXML = new List<string>();
            FNamesIndexXML = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            // When no index.xml exists at all, the maps stay empty and no message is shown.
            if (FNamesIndexXML.Count > 0)
            {
                // Only the first index.xml found is used; its parent directory is taken and the
                // file name appended again, so the existence check confirms that same file.
                DirectoryInfo mPath = new DirectoryInfo(FNamesIndexXML.First());
                mPath = mPath.Parent;
                if (File.Exists(Path.Combine(mPath.FullName, Index_XML)))
                {
                    XmlDocument w = new XmlDocument();
                    XmlNode nodeVariableLength;

                    try
                    {
                        w.Load(Path.Combine(mPath.FullName, Index_XML));

                        // Each Table is tested against all three fragments. A Table without URL
                        // throws on InnerText outside the inner try, which the outer catch
                        // reports, and that ends the whole loop.
                        foreach (XmlNode nodeMedia in w.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ktpl_bp"))
                            {
                                // Without a VariableLength child the loop throws on null and the
                                // catch below moves on to the next Table.
                                nodeVariableLength = nodeMedia.SelectSingleNode("VariableLength");
                                try
                                {
                                    int x = 0;
                                    foreach (XmlNode nodeVariableData in nodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld Feld = new Datenfeld();
                                        try
                                        { Feld.Feld = nodeVariableData.SelectSingleNode("Name").InnerText; }
                                        catch (Exception)
                                        {
                                            // A child without Name is skipped without using up an
                                            // index, so every later column gets an index one lower
                                            // than its position among the children.
                                            continue;
                                        }
                                        // A duplicate name makes Add throw; the catch below then
                                        // moves to the next Table, keeping the entries added so
                                        // far and skipping the remaining fragment tests for this
                                        // Table.
                                        thirdPartyProvidersImport.Dict_Kontenplan.Add(Feld.Feld, x);
                                        x = x + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same scheme for the journal columns; a Table whose URL contains
                            // several fragments fills several maps.
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journ_v"))
                            {
                                nodeVariableLength = nodeMedia.SelectSingleNode("VariableLength");
                                try
                                {
                                    int x = 0;
                                    foreach (XmlNode nodeVariableData in nodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld Feld = new Datenfeld();
                                        try
                                        { Feld.Feld = nodeVariableData.SelectSingleNode("Name").InnerText; }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(Feld.Feld, x);
                                        x = x + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same scheme for the balance list columns.
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susa_bp"))
                            {
                                nodeVariableLength = nodeMedia.SelectSingleNode("VariableLength");
                                try
                                {
                                    int x = 0;
                                    foreach (XmlNode nodeVariableData in nodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld Feld = new Datenfeld();
                                        try
                                        { Feld.Feld = nodeVariableData.SelectSingleNode("Name").InnerText; }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(Feld.Feld, x);
                                        x = x + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure to load or parse index.xml is only reported; the method
                        // returns normally and the readers then work with whatever the maps hold.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                FNamesIndexXML.Clear();
            }
        }

        /// <summary>
        /// Maps each ledger account number to the first short label seen for it in Kontenplan; it
        /// lives on the instance and is never cleared, so a later import with the same object still
        /// finds earlier labels.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Reads the ledger file, header row skipped, into ListeStammSachkonten and, for dotted
        /// account numbers, ListeStammUnterkonten; datenzeileAnzahl counts data rows so ErrorResult
        /// can name the failing one.
        /// </summary>
        private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> dataRead = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int datenzeileAnzahl = 0;

            foreach (string[] dataParts in dataRead.Skip(1))
            {
                // Skipping Header
                datenzeileAnzahl = datenzeileAnzahl + 1;

                Sachkonto KontenplanWerte = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();
                try
                {
                    KontenplanWerte.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    KontenplanWerte.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int datenfeld;
                    double testDouble;
                    // The account is normalised through double, so "01200" becomes "1200", and
                    // then translated by the old chart.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Konto", out datenfeld))               // Import_Spalte
                    {
                        KontenplanWerte.AltKonto = dataParts[datenfeld].Replace("\"", "");
                        if (double.TryParse(KontenplanWerte.AltKonto, out testDouble))
                        {
                            KontenplanWerte.AltKonto = testDouble.ToString();
                        }

                        KontenplanWerte.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(KontenplanWerte.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric translation skips the row; it is listed as rejected only
                        // when no chart change is active.
                        if (!double.TryParse(KontenplanWerte.KONTO, out testDouble))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                KontenplanWerte.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(KontenplanWerte);
                            }
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out datenfeld))         // Import_Spalte
                    {
                        KontenplanWerte.KURZBEZ = dataParts[datenfeld].Replace("\"", "");
                        KontenplanWerte.BEZEICHNUNG = dataParts[datenfeld].Replace("\"", "");

                        // A translated number with a dot is a sub-account: "1200.5" keeps "1200"
                        // as the ledger account, passes "5" and the label to
                        // UnterkontoSachkontoErmitteln, and clears the ledger account's own
                        // labels. The split only happens when a Bezeichnung column exists.
                        string[] KontenPrefix = KontenplanWerte.KONTO.Split('.');
                        if (KontenPrefix.Length > 1)
                        {
                            KontenplanWerte.KONTO = KontenPrefix[0];
                            Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontenPrefix[1], KontenplanWerte.BEZEICHNUNG, KontenPrefix[0]);

                            KontenplanWerte.KURZBEZ = "";
                            KontenplanWerte.BEZEICHNUNG = "";
                        }
                    }

                    // Number extension runs only on numeric account numbers.
                    if (Double.TryParse(KontenplanWerte.KONTO, out testDouble))
                    {
                        KontenplanWerte.Sachkonto_Nummern_Erweitern(KontenplanWerte, faktoren);
                    }

                    // Two fixed old account numbers per target chart, selected by Skr_Neu being
                    // "3" or "4", get KONTENART "0" and SATZART "KA"; the comparison uses the
                    // untranslated AltKonto.
                    if (faktoren.Skr_Neu == "3" & KontenplanWerte.AltKonto.ToLower() == "1410")
                    {
                        KontenplanWerte.KONTENART = "0";
                        KontenplanWerte.SATZART = "KA";
                    }
                    else if (faktoren.Skr_Neu == "3" & KontenplanWerte.AltKonto.ToLower() == "1610")
                    {
                        KontenplanWerte.KONTENART = "0";
                        KontenplanWerte.SATZART = "KA";
                    }
                    if (faktoren.Skr_Neu == "4" & KontenplanWerte.AltKonto.ToLower() == "1210")
                    {
                        KontenplanWerte.KONTENART = "0";
                        KontenplanWerte.SATZART = "KA";
                    }
                    else if (faktoren.Skr_Neu == "4" & KontenplanWerte.AltKonto.ToLower() == "3310")
                    {
                        KontenplanWerte.KONTENART = "0";
                        KontenplanWerte.SATZART = "KA";
                    }

                    // Sachkonten
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(KontenplanWerte);
                    // Unterkonten
                    if (Unterkonto.SATZARTUKTO == "UK")       // Ermittlung von Unterkonten
                    {
                        // Only rows where UnterkontoSachkontoErmitteln set SATZARTUKTO to "UK" add
                        // a sub-account entry.
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }
                    // The first label wins; for a sub-account row KURZBEZ was cleared above, so
                    // its main account is stored with an empty label if no plain row for it came
                    // first.
                    if (!Dict_Beschriftungen.ContainsKey(KontenplanWerte.KONTO))
                    {
                        Dict_Beschriftungen.Add(KontenplanWerte.KONTO, KontenplanWerte.KURZBEZ);
                    }
                }
                catch (System.Exception ex)
                {
                    // ErrorResult decides per failing row: "OK" skips just that row, while any
                    // other answer stops reading at once and also skips the sorting below.
                    if (KontenplanWerte.ErrorResult(ex, datenzeileAnzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            dataRead.Clear();

            // Sorting converts KONTO to Int64, so every stored account number must be numeric at
            // this point.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads the journal file row by row into a local list, which reaches the import object
        /// only through Buchungen_Einzeln_BSL4 after the last row.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> thirdPartyProvidersImport_Buchungsliste = new List<Buchung>();
            List<string[]> dataRead = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int datenzeileAnzahl = 0;

            foreach (string[] dataParts in dataRead.Skip(1))
            {
                // Skipping Header
                datenzeileAnzahl = datenzeileAnzahl + 1;

                Buchung Buchungen_Temp = new Buchung();
                Unterkonto Unterkonten_Temp = new Unterkonto();

                // Reset for each row; they record whether the row carries opening balances and
                // which amounts.
                bool EB_Wert_Vorhanden = false;
                double EB_Soll_Wert = 0;
                double EB_Haben_Wert = 0;

                try
                {
                    Buchungen_Temp.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int datenfeld;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out datenfeld))           // Import_Spalte
                    {
                        Buchungen_Temp.AltKonto = dataParts[datenfeld].Replace("\"", "");

                        double testDouble;
                        if (double.TryParse(Buchungen_Temp.AltKonto, out testDouble))
                        {
                            Buchungen_Temp.AltKonto = testDouble.ToString();
                        }

                        // Accounts named by SkipKonto_Check are dropped before any further work,
                        // numeric ones compared as whole numbers.
                        bool SkipKto = false;
                        double temp222;
                        if (double.TryParse(Buchungen_Temp.AltKonto, out temp222))
                        {
                            SkipKto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungen_Temp.AltKonto).ToString());
                        }
                        else
                        {
                            SkipKto = kontenrahmen_Alt.SkipKonto_Check(Buchungen_Temp.AltKonto);
                        }

                        if (SkipKto)
                        {
                            continue;
                        }

                        // Ermitteln_Konto sets Abgelehnt on failure; a rejected account goes to
                        // the shared hint list and the row is not posted.
                        Buchungen_Temp.KONTO = Buchungen_Temp.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonten_Temp).ToString();

                        if (Buchungen_Temp.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungen_Temp);
                        }
                        else
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buch_Nr", out datenfeld))
                            {
                                Buchungen_Temp.Buchungssatznummer = dataParts[datenfeld].Replace("\"", "");
                                Buchungen_Temp.SortNumber = Buchungen_Temp.Buchungssatznummer;
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out datenfeld))
                            {
                                Buchungen_Temp.AltGegenkonto = dataParts[datenfeld].Replace("\"", "");
                                // An empty counter account, or a row whose Buch_Nr was missing or
                                // empty, falls back to the clearing account
                                // Neu_Skr_VerrechnungsKonto, which then runs through the same skip
                                // check and translation.
                                if (Buchungen_Temp.AltGegenkonto == string.Empty)
                                {
                                    Buchungen_Temp.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                }

                                if (string.IsNullOrEmpty(Buchungen_Temp.SortNumber))
                                {
                                    Buchungen_Temp.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                }

                                double testDouble2;
                                if (double.TryParse(Buchungen_Temp.AltGegenkonto, out testDouble2))
                                {
                                    Buchungen_Temp.AltGegenkonto = testDouble2.ToString();
                                }

                                bool SkipKto2 = false;
                                double temp333;
                                if (double.TryParse(Buchungen_Temp.AltGegenkonto, out temp333))
                                {
                                    SkipKto2 = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungen_Temp.AltGegenkonto).ToString());
                                }
                                else
                                {
                                    SkipKto2 = kontenrahmen_Alt.SkipKonto_Check(Buchungen_Temp.AltGegenkonto);
                                }

                                if (SkipKto2)
                                {
                                    continue;
                                }

                                Buchungen_Temp.GEGENKONTO = Buchungen_Temp.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonten_Temp).ToString();

                                // If the counter account is rejected, it is copied into AltKonto
                                // and KONTO so the hint list shows the account that failed, and
                                // the row is dropped.
                                if (Buchungen_Temp.Abgelehnt)
                                {
                                    Buchungen_Temp.AltKonto = Buchungen_Temp.AltGegenkonto;
                                    Buchungen_Temp.KONTO = Buchungen_Temp.GEGENKONTO;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungen_Temp);
                                    continue;
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg_Datum", out datenfeld))  // Import_Spalte
                            {
                                string DatumWert = dataParts[datenfeld].Replace("\"", "");
                                // An eight-character value is read as a four-digit year, two-digit
                                // month and two-digit day and rebuilt as day.month.year; any other
                                // length only shows a message and leaves the booking dates unset.
                                if (DatumWert.Length == 8)                // BelDat
                                {
                                    string Jahr = DatumWert.Substring(0, 4);
                                    string Monat = DatumWert.Substring(4, 2);
                                    string Tag = DatumWert.Substring(6, 2);
                                    Buchungen_Temp.BELEGDATUM = Tag + "." + Monat + "." + Jahr;

                                    Buchungen_Temp.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungen_Temp.BELEGDATUM), faktoren);

                                    // The posting date is not the document date: BuchungsMonat
                                    // maps the month number to a date, and the calendar month and
                                    // year are read back from that date.
                                    Buchungen_Temp.WjMonat = Convert.ToInt32(Monat);
                                    Buchungen_Temp.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungen_Temp.WjMonat)).ToShortDateString();
                                    Buchungen_Temp.KaldenderJahrMonat = DateTime.Parse(Buchungen_Temp.BUCHUNGSDATUMTAG).Month.ToString();
                                    Buchungen_Temp.KaldenderJahrJahr = DateTime.Parse(Buchungen_Temp.BUCHUNGSDATUMTAG).Year.ToString();
                                }
                                else
                                {
                                    MessageBox.Show("Fehler Belegdatum");
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg_Nr", out datenfeld))
                            {
                                Buchungen_Temp.BELEGNR = dataParts[datenfeld].Replace("\"", "");
                            }

                            // Opening amounts are read first and rounded to two places: Soll 150
                            // and Haben 0 give BETRAG 150.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll_Saldo_Anfang", out datenfeld) && !string.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))         // Import_Spalte
                            {
                                EB_Soll_Wert = System.Math.Round(Convert.ToDouble(dataParts[datenfeld].Replace("\"", "")), 2);
                                EB_Wert_Vorhanden = true;
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben_Saldo_Anfang", out datenfeld) && !string.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))   // Import_Spalte
                            {
                                EB_Haben_Wert = System.Math.Round(Convert.ToDouble(dataParts[datenfeld].Replace("\"", "")), 2);
                                EB_Wert_Vorhanden = true;
                            }
                            Buchungen_Temp.BETRAG = System.Math.Round(EB_Soll_Wert - EB_Haben_Wert, 2);

                            // Without a net opening amount the ordinary Soll and Haben columns
                            // decide, so an empty Soll and Haben 80.5 give -80.5; a row still at
                            // zero is dropped. EB_Wert_Vorhanden stays true when opening amounts
                            // cancel out, such as 100 against 100, so that row still takes the
                            // opening-entry branch below.
                            if (Buchungen_Temp.BETRAG == 0)
                            {
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out datenfeld) && !string.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))
                                {
                                    Buchungen_Temp.BetragSoll = System.Math.Round(Convert.ToDouble(dataParts[datenfeld].Replace("\"", "")), 2);
                                }
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out datenfeld) && !string.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))
                                {
                                    Buchungen_Temp.BetragHaben = System.Math.Round(Convert.ToDouble(dataParts[datenfeld].Replace("\"", "")), 2);
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Vorzeichenumkehr_Knz", out datenfeld))
                                {
                                    // BetragVorzeichen is stored but does not change BETRAG in
                                    // this method.
                                    Buchungen_Temp.BetragVorzeichen = dataParts[datenfeld].Replace("\"", "");
                                }

                                Buchungen_Temp.BETRAG = System.Math.Round(Buchungen_Temp.BetragSoll - Buchungen_Temp.BetragHaben, 2);

                                if (Buchungen_Temp.BETRAG == 0)
                                {
                                    continue;
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle_I", out datenfeld))   // Import_Spalte
                            {
                                // The cost centre is copied to both sides and, when the old
                                // chart's Dict_Kost1 knows the value, replaced on both by its
                                // mapped value.
                                Buchungen_Temp.KOST1 = dataParts[datenfeld].Replace("\"", string.Empty);
                                Buchungen_Temp.GKOST1 = dataParts[datenfeld].Replace("\"", string.Empty);
                                if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchungen_Temp.KOST1))
                                {
                                    Buchungen_Temp.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchungen_Temp.KOST1].ToString();
                                    Buchungen_Temp.GKOST1 = Buchungen_Temp.KOST1;
                                }
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle_II", out datenfeld))  // Import_Spalte
                            {
                                // Same mapping for the second cost centre through Dict_Kost2.
                                Buchungen_Temp.KOST2 = dataParts[datenfeld].Replace("\"", string.Empty);
                                Buchungen_Temp.GKOST2 = dataParts[datenfeld].Replace("\"", string.Empty);
                                if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchungen_Temp.KOST2))
                                {
                                    Buchungen_Temp.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchungen_Temp.KOST2].ToString();
                                    Buchungen_Temp.GKOST2 = Buchungen_Temp.KOST2;
                                }
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Menge_Stueck", out datenfeld))   // Import_Spalte
                            {
                                Buchungen_Temp.KOSTMENGE = dataParts[datenfeld].Replace("\"", string.Empty);
                            }


                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchtext", out datenfeld))      // Import_Spalte
                            {
                                // Semicolons become hyphens, keeping the delimiter these files use
                                // out of the text.
                                Buchungen_Temp.BUCHUNGSTEXT = dataParts[datenfeld].Replace("\"", "").Replace(";", "-");
                            }

                            // Opening entries get posting key 7 and as counter account the
                            // opening-balance account for ledger accounts up to
                            // Neu_Skr_Bis_Sachkonten, above it the one for debtors or creditors
                            // by the debtor range. All other rows get key 4.
                            if (EB_Wert_Vorhanden)
                            {
                                // Example with assumed limits: Neu_Skr_Bis_Sachkonten 9999 and a
                                // debtor range 10000 to 69999 send account 1200 to
                                // Neu_Skr_Sv_Sach, 10050 to Neu_Skr_Sv_Deb and 70010 to
                                // Neu_Skr_Sv_Kred. A non-numeric KONTO throws here and lands in
                                // the catch.
                                if (Convert.ToInt64(Buchungen_Temp.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    Buchungen_Temp.BUCHUNGSSL = "7";
                                    Buchungen_Temp.BetragSaldovortrag = Buchungen_Temp.BETRAG;
                                    Buchungen_Temp.GEGENKONTO = (faktoren.Neu_Skr_Sv_Sach).ToString();
                                }
                                else if (Convert.ToInt64(Buchungen_Temp.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    Buchungen_Temp.BUCHUNGSSL = "7";
                                    Buchungen_Temp.BetragSaldovortrag = Buchungen_Temp.BETRAG;
                                    Buchungen_Temp.GEGENKONTO = (Convert.ToInt64(Buchungen_Temp.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchungen_Temp.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren ? faktoren.Neu_Skr_Sv_Deb : faktoren.Neu_Skr_Sv_Kred).ToString();
                                }
                            }
                            else
                            {
                                Buchungen_Temp.BUCHUNGSSL = "4";
                            }

                            thirdPartyProvidersImport_Buchungsliste.Add(Buchungen_Temp);
                        }

                    }


                }
                catch (System.Exception ex)
                {
                    // Same row error handling as the ledger reader; any answer other than "OK"
                    // returns before Buchungen_Einzeln_BSL4, so none of the collected rows are
                    // handed on.
                    if (Buchungen_Temp.ErrorResult(ex, datenzeileAnzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            dataRead.Clear();
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(thirdPartyProvidersImport_Buchungsliste, faktoren);
        }

        /// <summary>
        /// Reads the ledger balance file into ListeSaldenSachkonten; every row is dated at fiscal
        /// year end and carries the clearing account as counter account.
        /// </summary>
        private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> dataRead = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int datenzeileAnzahl = 0;
            foreach (string[] dataParts in dataRead.Skip(1))    // Skipping Header
            {
                Saldo SaldoWerte = new Saldo();

                string Bilanzzuordnung = string.Empty;
                datenzeileAnzahl = datenzeileAnzahl + 1;

                try
                {
                    SaldoWerte.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                    SaldoWerte.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;


                    SaldoWerte.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int datenfeld;
                    // Without a Konto column in the map every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out datenfeld))
                    {

                        SaldoWerte.AltKonto = dataParts[datenfeld].Replace("\"", "");
                        double testDouble;
                        if (double.TryParse(SaldoWerte.AltKonto, out testDouble))
                        {
                            SaldoWerte.AltKonto = testDouble.ToString();
                        }

                        SaldoWerte.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(SaldoWerte.AltKonto, faktoren.KrWechselAktiv);

                        // Dotted numbers are folded into their main account, so "1200.5" counts as
                        // "1200"; several rows can then fall on one account and are merged below.
                        string[] KontenPrefix = SaldoWerte.KONTO.Split('.');
                        if (KontenPrefix.Length > 1)
                        {
                            SaldoWerte.KONTO = KontenPrefix[0];
                        }

                        SaldoWerte.NEU_KontoNummernErweiternKonto(Convert.ToInt64(SaldoWerte.KONTO), SaldoWerte.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Bilanzwert_Knz", out datenfeld))
                    {
                        Bilanzzuordnung = dataParts[datenfeld].Replace("\"", "");
                    }


                    // A balance marked "h" in Bilanzwert_Knz, in either letter case, is negated,
                    // and the sign then puts it into EbHaben or EbSoll: 500 marked h becomes
                    // EbSaldo -500 and EbHaben 500.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Eroeffnungsbilanzwert", out datenfeld))
                    {
                        if (!String.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))
                        {
                            SaldoWerte.EbSaldo = Convert.ToDouble(dataParts[datenfeld].Replace("\"", ""));
                            if (Bilanzzuordnung.ToLower() == "h")
                            {
                                SaldoWerte.EbSaldo = SaldoWerte.EbSaldo * -1;
                            }

                            if (SaldoWerte.EbSaldo < 0)
                            {
                                SaldoWerte.EbHaben = SaldoWerte.EbSaldo * -1;
                            }
                            else
                            {
                                SaldoWerte.EbSoll = SaldoWerte.EbSaldo;
                            }
                        }
                    }



                    // The year's totals land in Soll12 and Haben12 only; the other month fields
                    // are never filled in this method.
                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Soll", out datenfeld))
                    {
                        if (!String.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))
                        {
                            SaldoWerte.Soll12 = Convert.ToDouble(dataParts[datenfeld].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Haben", out datenfeld))
                    {
                        if (!String.IsNullOrEmpty(dataParts[datenfeld].Replace("\"", "")))
                        {
                            SaldoWerte.Haben12 = Convert.ToDouble(dataParts[datenfeld].Replace("\"", ""));
                        }
                    }

                    SaldoWerte.JvkzSoll = System.Math.Round(SaldoWerte.Soll12, 2);
                    SaldoWerte.JvkZHaben = System.Math.Round(SaldoWerte.Haben12, 2);

                    // Rows with no movement and no opening balance are skipped. Otherwise EbSaldo
                    // -500, Soll 200 and Haben 50 give JahrBewegung 150 and EndSaldo -350.
                    if (SaldoWerte.JvkzSoll == 0 & SaldoWerte.JvkZHaben == 0 & SaldoWerte.EbSaldo == 0)
                    {
                        continue;
                    }

                    SaldoWerte.JahrBewegung = System.Math.Round(SaldoWerte.JvkzSoll - SaldoWerte.JvkZHaben, 2);
                    SaldoWerte.EndSaldo = System.Math.Round(SaldoWerte.EbSaldo + SaldoWerte.JahrBewegung, 2);

                    // Labels come from Dict_Beschriftungen, filled by Kontenplan; an account never
                    // seen there, or a run with the ledger file unchecked, gets an empty label.
                    string bezeichnung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(SaldoWerte.KONTO))
                    {
                        bezeichnung = Dict_Beschriftungen[SaldoWerte.KONTO];
                    }
                    SaldoWerte.BEZEICHNUNG = bezeichnung;

                    // Das hinzufügen: Saldenliste Sachkonten
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(SaldoWerte.KONTO))
                    {
                        // The first row of an account stores the entry and puts its end balance
                        // into Dict_Abgleich_Saldenliste.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(SaldoWerte);
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(SaldoWerte.KONTO, SaldoWerte.EndSaldo);
                    }
                    else
                    {
                        // Later rows for the same account are added onto the first: end balances
                        // 100 and -30 leave 70 both in the dictionary and in the stored entry, and
                        // every amount field of the stored Saldo is summed the same way.
                        double Abweichung = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[SaldoWerte.KONTO];
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[SaldoWerte.KONTO] = Abweichung + SaldoWerte.EndSaldo;

                        Saldo ExistierenderWert = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == SaldoWerte.KONTO);
                        if (ExistierenderWert != null)
                        {
                            ExistierenderWert.EbSoll = ExistierenderWert.EbSoll + SaldoWerte.EbSoll;
                            ExistierenderWert.EbHaben = ExistierenderWert.EbHaben + SaldoWerte.EbHaben;
                            ExistierenderWert.EbSaldo = ExistierenderWert.EbSaldo + SaldoWerte.EbSaldo;
                            ExistierenderWert.JvkzSoll = ExistierenderWert.JvkzSoll + SaldoWerte.JvkzSoll;
                            ExistierenderWert.JvkZHaben = ExistierenderWert.JvkZHaben + SaldoWerte.JvkZHaben;
                            ExistierenderWert.JahrBewegung = ExistierenderWert.JahrBewegung + SaldoWerte.JahrBewegung;
                            ExistierenderWert.EndSaldo = ExistierenderWert.EndSaldo + SaldoWerte.EndSaldo;
                            ExistierenderWert.Soll01 = ExistierenderWert.Soll01 + SaldoWerte.Soll01;
                            ExistierenderWert.Soll02 = ExistierenderWert.Soll02 + SaldoWerte.Soll02;
                            ExistierenderWert.Soll03 = ExistierenderWert.Soll03 + SaldoWerte.Soll03;
                            ExistierenderWert.Soll04 = ExistierenderWert.Soll04 + SaldoWerte.Soll04;
                            ExistierenderWert.Soll05 = ExistierenderWert.Soll05 + SaldoWerte.Soll05;
                            ExistierenderWert.Soll06 = ExistierenderWert.Soll06 + SaldoWerte.Soll06;
                            ExistierenderWert.Soll07 = ExistierenderWert.Soll07 + SaldoWerte.Soll07;
                            ExistierenderWert.Soll08 = ExistierenderWert.Soll08 + SaldoWerte.Soll08;
                            ExistierenderWert.Soll09 = ExistierenderWert.Soll09 + SaldoWerte.Soll09;
                            ExistierenderWert.Soll10 = ExistierenderWert.Soll10 + SaldoWerte.Soll10;
                            ExistierenderWert.Soll11 = ExistierenderWert.Soll11 + SaldoWerte.Soll11;
                            ExistierenderWert.Soll12 = ExistierenderWert.Soll12 + SaldoWerte.Soll12;
                            ExistierenderWert.Soll13 = ExistierenderWert.Soll13 + SaldoWerte.Soll13;
                            ExistierenderWert.Soll14 = ExistierenderWert.Soll14 + SaldoWerte.Soll14;
                            ExistierenderWert.Haben01 = ExistierenderWert.Haben01 + SaldoWerte.Haben01;
                            ExistierenderWert.Haben02 = ExistierenderWert.Haben02 + SaldoWerte.Haben02;
                            ExistierenderWert.Haben03 = ExistierenderWert.Haben03 + SaldoWerte.Haben03;
                            ExistierenderWert.Haben04 = ExistierenderWert.Haben04 + SaldoWerte.Haben04;
                            ExistierenderWert.Haben05 = ExistierenderWert.Haben05 + SaldoWerte.Haben05;
                            ExistierenderWert.Haben06 = ExistierenderWert.Haben06 + SaldoWerte.Haben06;
                            ExistierenderWert.Haben07 = ExistierenderWert.Haben07 + SaldoWerte.Haben07;
                            ExistierenderWert.Haben08 = ExistierenderWert.Haben08 + SaldoWerte.Haben08;
                            ExistierenderWert.Haben09 = ExistierenderWert.Haben09 + SaldoWerte.Haben09;
                            ExistierenderWert.Haben10 = ExistierenderWert.Haben10 + SaldoWerte.Haben10;
                            ExistierenderWert.Haben11 = ExistierenderWert.Haben11 + SaldoWerte.Haben11;
                            ExistierenderWert.Haben12 = ExistierenderWert.Haben12 + SaldoWerte.Haben12;
                            ExistierenderWert.Haben13 = ExistierenderWert.Haben13 + SaldoWerte.Haben13;
                            ExistierenderWert.Haben14 = ExistierenderWert.Haben14 + SaldoWerte.Haben14;
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // Same row error handling as the other readers; any answer other than "OK"
                    // returns before the sort below.
                    if (SaldoWerte.ErrorResult(ex, datenzeileAnzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            dataRead.Clear();
            // Sorted by numeric account number once all rows are in; the sort covers the whole
            // list, including entries that were already in it before this call.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
