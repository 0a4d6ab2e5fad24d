/*
 * Reads an audit-format export of an AS/400 bookkeeping system (an index.xml plus
 * semicolon-separated CSV files) and turns it into the converter's import model. CanConvert and
 * SetControls recognise the export by its file names and by the provider name.
 * MandantenstammAusWirtschaftsjahr then builds the client master record and fiscal year from
 * index.xml, fdgobd.csv and fdksakp.csv. DatenEinlesen later locates the data files, rebuilds the
 * column-position maps from index.xml, and runs the master-data, posting and balance readers in a
 * fixed order, each appending to lists on the ThirdPartyProvidersImport object. Two instance
 * dictionaries carry compression accounts and account labels from the earlier readers to the later
 * ones, so that call order must be kept.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;



namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider plugin whose interface properties are mostly constants and whose only mutable state
    /// is the two dictionaries below. Those dictionaries are filled during DatenEinlesen and never
    /// cleared. A second import run on the same instance therefore keeps the entries of the first
    /// run, and the ContainsKey guards keep the first value for any key seen again.
    /// </summary>
    internal class Kaps2 : IThirdPartyProvider
    {
        /// <summary>
        /// Maps an old account key, exactly as it appears in column 0 of the verdichtungskonten
        /// file (quotes removed, trailing blanks trimmed), to its still unconverted compression
        /// account from column 1. DebitorenStamm and KreditorenStamm look it up with their prefixed
        /// AltKonto, such as "D12345", so the keys in the file must carry the same D or K prefix to
        /// be found.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Maps a converted account number (KONTO) to its short label. The three master-data
        /// readers fill it, and the first account to claim a number keeps it, so debtors win over
        /// creditors and creditors over ledger accounts. The three balance readers read it to label
        /// each Saldo; a balance without a matching master record gets an empty label.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Bezeichnung der Aufbereitungsart
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                // Every posting this class creates, except the balance carry-forwards, takes
                // faktoren.Neu_Skr_VerrechnungsKonto as GEGENKONTO, which fits this constant name.
                return "Verrechnungskonto";
            }
        }

        /// <summary>
        /// Checkbox zeigt an, dass die Sachkontenverwaltung mit Hilfe eines ThirdPartyProviders automatisch ausgewählt wurde.
        /// </summary>
        public bool Automatically
        {
            get;
            set;
        }

        /// <summary>
        /// Textbox ist enabled
        /// </summary>
        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        }

        /// <summary>
        /// Checkbox für Buchungskreisverwaltung freigeschaltet?
        /// </summary>
        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }

        /// <summary>
        /// Checkbox für Controllingverwaltung freigeschaltet?
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                // Controlling, tax-key management, document preparation, asset accounting and
                // open-item lists all return a constant false, and no reader in this class handles
                // any of those kinds of data.
                return false;
            }
        }

        /// <summary>
        /// Checkbox für Steuerschlüsselverwaltung freigeschaltet?
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checkbox für Anlagenbuchhaltung ist enabled?
        /// </summary> 
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Anlagenbuchhaltung ist checked?
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checkbox für Buchungen ist enabled?
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            // Postings, debtors, financial accounting, creditors, ledger accounts and balance
            // lists report both enabled and checked. DatenEinlesen checks the matching faktoren
            // flags (Chk_Buchungen, Chk_Debitoren, Chk_Kreditoren, Chk_Sachkonten,
            // Chk_Saldenlisten) to decide which files to load.
            get
            {
                return true;
            }
        }
        /// <summary>
        /// Buchungen ist checked?
        /// </summary>
        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Debitoren ist enabled?
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Debitoren ist checked?
        /// </summary>
        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Finanzbuchhaltung ist enabled?
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Finanzbuchhaltung ist checked?
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Kreditoren ist enabled?
        /// </summary>
        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Kreditoren ist checked?
        /// </summary>
        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Mandant ist enabled?
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get
            {
                // Mandant reports checked while its checkbox is disabled, so the client option is
                // fixed on for this provider.
                return false;
            }
        }
                     
        /// <summary>
        /// Mandant ist checked?
        /// </summary>
        public bool chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für OP-Listen ist enabled?
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// OP-Listen ist checked?
        /// </summary>
        public bool chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checkbox für Sachkonten ist enabled?
        /// </summary>
        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Sachkonten ist checked?
        /// </summary>
        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Saldenlisten ist enabled?
        /// </summary>
        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Saldenlisten ist checked?
        /// </summary>
        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Checkbox für Dokumente Aufbereiten ist enabled?
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Can view freie Felder
        /// </summary>
        public bool FreieFelder
        {
            get
            {
               // The posting readers fill BU_FREIESFELD1 to BU_FREIESFELD3 with the raw counter
               // account, its converted number and the BU_USTP value.
               return true;
            }
        }

        /// <summary>
        /// SkSkipKonto ist checked?
        /// </summary>
        public bool skipKonten_Standard
        {
            get
            {
                // KontenblattSachkonten and Salden_Sachkonten call
                // kontenrahmen_Alt.SkipKonto_Check to drop ledger accounts from postings and
                // carry-forwards.
                return true;
            }
        }   
                  
        /// <summary>
        /// Checkbox Präfix ist freigeschaltet
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                // Prefix handling is off throughout: every prefix checkbox is disabled and
                // unchecked, and both prefix numbers below are 0. The D and K letters this class
                // puts in front of AltKonto are string literals in the readers and do not depend
                // on these values.
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checkbox Präfix ist freigeschaltet
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checkbox Präfix ist freigeschaltet
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return false;
            }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 0;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 0;
            }
        }

        public string NameDerKlasse
        {
            get
            {
                // Kaps2 does not override ToString, so object.ToString returns the full type name
                // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Kaps2". Callers take
                // Split('.').Last(), which gives "Kaps2" for Mandantenstamm.Provider and for the
                // year-count error.
                return this.ToString();
            }
        }
        
        /// <summary>
        /// Code page 1252 (Windows-1252) by default. Every File.ReadAllLines, StreamReader and
        /// Faktoren.PrepareData call in this class passes this value, so changing it changes how
        /// all export files are decoded, including the characters the readers later replace by
        /// umlauts.
        /// </summary>
        public Encoding encoding
        {
            get;
            set;
        } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Prüfen, ob es sich beim ausgewählten Ordner um ein Verzeichnis des 
        /// ThirdPartyProvider handelt.
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Only the file-name part of each path is compared, lower-cased, so folders and letter
            // case do not matter. The export counts as recognised only when fdjbu.csv, fdksakp.csv
            // and index.xml all occur, in any order. Duplicates are harmless, and an empty
            // sequence returns false. fdjbu.csv serves only as a marker here; DatenEinlesen never
            // loads it.
            string s_fdjbu = "fdjbu.csv";
            string s_fdksakp = "fdksakp.csv";
            string s_index = "index.xml";

            bool b_ImportValid_fdksakp = false;
            bool b_ImportValid_fdjbu = false;
            bool b_ImportValid_Index = false;

            // Each flag only ever goes from false to true, so the loop can be run over a list of
            // any length without resetting state.
            foreach( string info in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(info);
                if (fi.Name.ToLower().Equals(s_fdjbu))
                {
                    b_ImportValid_fdjbu = true;
                }

                if (fi.Name.ToLower().Equals(s_fdksakp))
                {
                    b_ImportValid_fdksakp = true;
                }

                if (fi.Name.ToLower().Equals(s_index))
                {
                    b_ImportValid_Index = true;
                }
            }

            return b_ImportValid_fdjbu && b_ImportValid_fdksakp && b_ImportValid_Index;
                
        }

        /// <summary>
        /// ThirdParty Provider eintragen, die von diesem Import unterstützt werden.
        /// </summary>
        /// <returns></returns>
        public List<string> EmbeddedProvider()
        {
            // SetControls compares against this list. Renaming or adding an entry here changes
            // which provider names SetControls accepts.
            List<string> compatibleProvider = new List<string> { "AS400-Kaps2" };

            return compatibleProvider;
        }

        /// <summary>
        /// Auswahl der GUI Eigenschaften und der spezifischen Parameter.
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        public bool SetControls(string ProviderName)
        {
            // Returns true only when ProviderName equals "AS400-Kaps2" exactly, using
            // case-sensitive string equality; null or any other name gives false. No control is
            // changed here, because the GUI values come from the constant properties above.
            bool ControlsSet = false;
            List<string> check = EmbeddedProvider();

            foreach (var cp in check)
            {
                if (cp == ProviderName)
                {
                    ControlsSet = true;
                    break;
                }
            }

            return ControlsSet;
        }

        /// <summary>
        /// Gefundene Geschäftsjahre ausgeben
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <param name="PathZeitraum"></param>
        /// <param name="ErkennungArt"></param>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds one Mandantenstamm and returns it in a one-element list on every path. The
            // steps are: check the folder structure, refuse more than one fdgobd.csv, take the
            // fiscal year from index.xml, the client identity from fdgobd.csv and two SKR
            // parameters from fdksakp.csv, then hand over dtb_mandant2.csv if present. Later steps
            // write to the same object, so PathOriginalFibu, for example, is first set to the
            // folder of index.xml and then to the folder of fdgobd.csv.
            Analyse ana = new Analyse();
            List<Mandantenstamm> Mandantstammdaten = new List<Mandantenstamm>();
            FileInfo fi_MandStamm;
            List<string> importedDataCSVhelper = new List<string>();
            Mandantenstamm Mandantstamm = new Mandantenstamm();
            List<string> c_WirtschaftsjahrAnfang = new List<string>();
            List<string> c_WirtschaftsjahrEnde = new List<string>();
            List<int> lineLaenge = new List<int>();
            List<int> rowAnzahl = new List<int>();
            List<int> TAG = new List<int>();

            // Prüfung der Dateistruktur

            if (ErkennungArt == "manuell")
            {
                //Pfadstruktur muss den Vorgaben entsprechen
                ana.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantstamm);
            }
            else
            {
                //bei Autoerkennung reicht die Erkennung des ThirdPartyProviders, da nur nach einem einzigen ThirdPartyProvider gesucht wird.
                Mandantstamm.Result = true;
            }

            // When the structure check fails and the error dialog returns OK, the record goes back
            // at once with an empty Mandantennummer. Any other answer skips the whole else block
            // and reaches the final Add, so the same record is returned with Result still false
            // and no file read.
            if (!Mandantstamm.Result)
            {
                if (ana.ErrorResult(ProviderName) == DialogResult.OK)
                {
                    Mandantstamm.Mandantennummer = string.Empty;
                    // eintragen
                    Mandantstammdaten.Add(Mandantstamm);
                    return Mandantstammdaten;
                }
            }
            else
            {
                // Anzahl der gefundenen Zeiträume
                List<string> ImportedDataCSVFiles = new List<string>();
                // Pattern matching in Directory.EnumerateFiles is case-insensitive on Windows.
                // More than one match aborts: the error helper gets the count and "Kaps2", and the
                // record returns with Result false and an empty Mandantennummer. Zero matches is
                // not rejected here; the fdgobd.csv step below then finds nothing, and the client
                // fields stay unset.
                ImportedDataCSVFiles = Directory.EnumerateFiles(PathZeitraum, "FDGOBD.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (ImportedDataCSVFiles.Count > 1)
                {
                    // einlesen der Daten abbrechen und enspr. Hinweis ausgeben.
                    Mandantstamm.Error_AnzahlJahre_Result(ImportedDataCSVFiles.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ImportedDataCSVFiles.Clear();
                    Mandantstamm.Mandantennummer = string.Empty;
                    Mandantstamm.Result = false;
                    Mandantstammdaten.Add(Mandantstamm);
                    return Mandantstammdaten;
                }



                // Geschäftsjahre aus der Index.xml ermitteln 
                try
                {
                    // Every index.xml below PathZeitraum is processed, and each one overwrites the
                    // fiscal-year fields written by the one before. With several index files, the
                    // last one enumerated therefore decides the result.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        List<string> fileNames = new List<string>();
                        fi_MandStamm = new FileInfo(file);
                        Mandantstamm.PathOriginalFibu = fi_MandStamm.DirectoryName;

                        // Ermitteln der Dateinamen
                        XmlDocument myIndex = new XmlDocument();

                        try
                        {
                            // A load or parse failure of this first pass is swallowed and leaves
                            // fileNames empty. In that case no period is found, and the [0] access
                            // further down throws into the outer handler.
                            myIndex.Load(fi_MandStamm.FullName);

                            XmlNodeList Tables = myIndex.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; i <= Tables.Count - 1; i++)
                            {
                                fileNames.Add(Tables[i].InnerXml);
                            }

                            // The URLs are sorted alphabetically (ordinal-insensitive default
                            // comparer), and this order decides which table's period is taken
                            // below.
                            fileNames = fileNames.OrderBy(q => q).ToList();
                        }
                        catch (Exception ex)
                        {
                        }


                        // Ermitteln der Zeiträume für jede Datei
                        Zeitraum zeitraum = new Zeitraum();
                        // For each sorted file name, the Table whose URL matches is searched, and
                        // the first Validity child with both From and To gives the period. A child
                        // lacking either makes InnerText run on null; the resulting exception is
                        // caught, and continue tries the next child. The break keeps at most one
                        // period per table.
                        List<Zeitraum> Zeitraeume = new List<Zeitraum>();
                        XmlDocument Index_ = new XmlDocument();
                        // The same file is loaded a second time for the XPath query.
                        // "//Media//Table" finds Table elements at any depth below any Media
                        // element. A failure of this Load is not caught locally and ends the
                        // index.xml step through the outer handler.
                        Index_.Load(fi_MandStamm.FullName);
                        XmlNodeList Tables_ = Index_.DocumentElement.SelectNodes("//Media//Table");


                        try
                        {
                            for (int i = 0; i < fileNames.Count; i++)
                            {
                                foreach (XmlNode Tabelle in Tables_)
                                {

                                    // A Table without a URL child throws here. The catch around
                                    // the whole loop then ends the matching for this index.xml,
                                    // and only the periods found before that point remain.
                                    if (Tabelle.SelectSingleNode("URL").InnerText == fileNames[i])
                                    {
                                        XmlNode Validity = Tabelle.SelectSingleNode("Validity");
                                        try
                                        {
                                            // A matching Table without Validity throws on
                                            // ChildNodes. That exception is swallowed, and the
                                            // table contributes no period.
                                            foreach (XmlNode node in Validity.ChildNodes)
                                            {
                                                zeitraum = new Zeitraum();
                                                zeitraum.Datei = fileNames[i];
                                                try
                                                {
                                                    zeitraum.Anfang = node.SelectSingleNode("From").InnerText;
                                                    zeitraum.Ende = node.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                        }


                        // die Zeiträume der Index.xml sind in der Regel immer identisch
                        List<string> ZeitraumeOnlyTakeTheFirstLine = new List<string>();
                        // Only the first collected period is used, which comes from the
                        // alphabetically first file that had a valid From/To pair. From and To are
                        // joined with ';' here and split again right below.
                        foreach (Zeitraum zr in Zeitraeume)
                        {
                            ZeitraumeOnlyTakeTheFirstLine.Add(zr.Anfang + ";" + zr.Ende);
                            break;
                        }

                        // When no table produced a period, index 0 throws. The outer catch then
                        // shows its box and leaves all fiscal-year fields unset.
                        String[] arrSplit = ZeitraumeOnlyTakeTheFirstLine[0].Split(';');

                        // With the de-DE culture, the '/' in these patterns stands for the
                        // culture's date separator '.', so "01.01.2023" matches "dd/MM/yyyy" and
                        // takes the first branch. The Substring offsets 0, 3 and 6 then read day,
                        // month and year from that dd.MM.yyyy layout. The end date is not parsed
                        // on its own; it is sliced with the same offsets as the start date.
                        string[] DateFormats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        DateTime dateValue;
                        if (DateTime.TryParseExact(arrSplit[0], DateFormats, new CultureInfo("de-DE"), DateTimeStyles.None, out dateValue))
                        {
                            Mandantstamm.WjBeginn = arrSplit[0];
                            Mandantstamm.WjBeginnTag = arrSplit[0].Substring(0, 2);
                            Mandantstamm.WjBeginnMonat = arrSplit[0].Substring(3, 2);
                            Mandantstamm.WjBeginnJahr = arrSplit[0].Substring(6, 4);
                            Mandantstamm.Jahr = Mandantstamm.WjBeginnJahr;

                            // WjEnde and its parts assume the end date has the same dd.MM.yyyy
                            // layout as the start date, because only the start date was tested.
                            Mandantstamm.WjEnde = arrSplit[1];
                            Mandantstamm.WjEndeTag = arrSplit[1].Substring(0, 2);
                            Mandantstamm.WjEndeMonat = arrSplit[1].Substring(3, 2);
                            Mandantstamm.WjEndeJahr = arrSplit[1].Substring(6, 4);
                        }
                        else
                        {
                            // Fallback for a value none of the formats accepted, read as yyyyMMdd.
                            // For example, "20230101" gives year "2023", month "01", day "01" and
                            // WjBeginn "01.01.2023". A value shorter than eight characters throws
                            // into the outer handler.
                            Mandantstamm.WjBeginnTag = arrSplit[0].Substring(6, 2);
                            Mandantstamm.WjBeginnMonat = arrSplit[0].Substring(4, 2);
                            Mandantstamm.WjBeginnJahr = arrSplit[0].Substring(0, 4);
                            Mandantstamm.Jahr = Mandantstamm.WjBeginnJahr;
                            Mandantstamm.WjBeginn = Mandantstamm.WjBeginnTag + "." + Mandantstamm.WjBeginnMonat + "." + Mandantstamm.WjBeginnJahr;

                            Mandantstamm.WjEndeTag = arrSplit[1].Substring(6, 2);
                            Mandantstamm.WjEndeMonat = arrSplit[1].Substring(4, 2);
                            Mandantstamm.WjEndeJahr = arrSplit[1].Substring(0, 4);
                            Mandantstamm.WjEnde = Mandantstamm.WjEndeTag + "." + Mandantstamm.WjEndeMonat + "." + Mandantstamm.WjEndeJahr;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure of the index.xml step shows an information box and continues
                    // with fdgobd.csv. Result is not changed, so a record without fiscal-year data
                    // can still come back as valid.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }


                // Informationen aus der Mandantendatei fdgobd.csv und zusammenfassen der Mandantendaten aus der index.xml
                foreach (string file in Directory.EnumerateFiles(PathZeitraum, "FDGOBD.csv", System.IO.SearchOption.AllDirectories))
                {
                    fi_MandStamm = new FileInfo(file);
                    string name = fi_MandStamm.Name.ToLower();
                    string file_fdgobd = fi_MandStamm.FullName;

                    try
                    {
                        // The whole file is read with the class encoding. Every line writes the
                        // same fields, so the returned values are those of the last line. The
                        // split is a plain Split(';'), so a ';' inside a quoted value shifts all
                        // later columns. A line with fewer than eight fields throws on csvarray[6]
                        // or csvarray[7], the error box appears, and the values from earlier lines
                        // stay.
                        importedDataCSVhelper = File.ReadAllLines(file_fdgobd, encoding).ToList();

                        for (int j = 0; j <= importedDataCSVhelper.Count - 1; j++)
                        {
                            String[] csvarray = importedDataCSVhelper[j].Split(';');
                            // Columns 0 to 2 hold client number, VAT id and tax number; columns 3
                            // to 5 are not read.
                            Mandantstamm.Mandantennummer = csvarray[0].Replace("\"", string.Empty);
                            Mandantstamm.UstID = csvarray[1].Replace("\"", string.Empty);
                            // Quotes and slashes are removed from the tax number, so
                            // "12/345/67890" becomes "1234567890".
                            Mandantstamm.SteuerNummer = csvarray[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                            Mandantstamm.Name1 = csvarray[6].Replace("\"", string.Empty);
                            // Name1 and Kurzbezeichnung both come from column 6, so the short name
                            // always equals the full name.
                            Mandantstamm.Kurzbezeichnung = csvarray[6].Replace("\"", string.Empty);
                            Mandantstamm.Ort = csvarray[7].Replace("\"", string.Empty);
                            Mandantstamm.PathOriginalFibu = fi_MandStamm.DirectoryName;
                            Mandantstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }


                // SkrParameter erstellen
                // Inhalt der Datei fdksakp.csv
                try
                {
                    // Only the first fdksakp.csv found is used. Any exception in this block, such
                    // as a non-numeric column 0, is swallowed without a message, and SkrParameter
                    // is then never called.
                    List<string> TypKontoCSVHelper = new List<string>();
                    List<string> ImportedDataCSVHelper_skr4 = new List<string>();
                    string fdksakp_SKR = string.Empty;
                    string Beratername = string.Empty;
                    string Beraternummer = string.Empty;
                    string fdksakp_KarteID = string.Empty;
                    string SkrVersion = string.Empty;
                    string AsciiImportWert = string.Empty;
                    string SkrVersionSachkontennummer = string.Empty;

                    TypKontoCSVHelper = Directory.EnumerateFiles(PathZeitraum, "fdksakp.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (TypKontoCSVHelper.Count > 0)
                    {
                        // The file is read completely into memory. Both scans start at index 2, so
                        // the first two lines are never examined.
                        ImportedDataCSVHelper_skr4 = File.ReadAllLines(TypKontoCSVHelper[0], encoding).ToList();
                        // The first row whose column 1, with quotes removed and lower-cased,
                        // starts with "kasse" supplies fdksakp_KarteID from its column 0. Rows
                        // after it are not looked at.
                        for (int i = 2; i < ImportedDataCSVHelper_skr4.Count; i++)
                        {
                            string fdksakp_BeraterNrName = ImportedDataCSVHelper_skr4[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            if (fdksakp_BeraterNrName.ToLower().StartsWith("kasse"))
                            {
                                fdksakp_KarteID = ImportedDataCSVHelper_skr4[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                // The Int64 round trip strips leading zeros, so "000123" becomes
                                // "123". A non-numeric value is kept as read.
                                if (long.TryParse(fdksakp_KarteID, out long karteNr)) { fdksakp_KarteID = Convert.ToString(karteNr); }
                                break;
                            }
                        }

                        for (int i = 2; i < ImportedDataCSVHelper_skr4.Count; i++)
                        {
                            string fdksakp_BeraterNrName = ImportedDataCSVHelper_skr4[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            // The same scan, this time for the first label starting with
                            // "software", fills AsciiImportWert. These two are the only values
                            // taken from the file; the other SkrParameter arguments stay empty
                            // strings.
                            if (fdksakp_BeraterNrName.ToLower().StartsWith("software"))
                            {
                                AsciiImportWert = ImportedDataCSVHelper_skr4[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                if (long.TryParse(AsciiImportWert, out long asciiNr)) { AsciiImportWert = Convert.ToString(asciiNr); }
                                break;
                            }
                        }
                        // Mandantstamm is passed both as the target and as an argument.
                        // SkrParameter runs only when at least one fdksakp.csv exists, even if
                        // neither search term was found.
                        Mandantstamm.SkrParameter(Mandantstamm, fdksakp_SKR, Beratername, Beraternummer, fdksakp_KarteID, AsciiImportWert, SkrVersion, SkrVersionSachkontennummer);
                    }
                    TypKontoCSVHelper.Clear();
                    ImportedDataCSVHelper_skr4.Clear();
                }
                catch (Exception ex)
                {

                }


                List<string> MandantenDatei = new List<string>();
                MandantenDatei = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                if (MandantenDatei.Count > 0)
                {
                    // The whole list of matches is handed over, and the call comes last, after all
                    // values from the export have been set on the record.
                    Mandantstamm.MandantenstammGespeichert(Mandantstamm, MandantenDatei);
                }
            }

            // eintragen
            Mandantstammdaten.Add(Mandantstamm);
            return Mandantstammdaten;
        }

        /// <summary>
        /// Daten einlesen
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="kontenrahmen_Neu"></param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Each file_* variable ends up holding the full path of one export file. It stays
            // empty when the file is missing or its option in faktoren is off, and an empty path
            // makes the matching reader below be skipped.
            string file_fdksakp = string.Empty;
            string file_Mehrspalter = string.Empty;
            string file_fddekp = string.Empty;
            string file_fdkrkp = string.Empty;
            string file_fdkde = string.Empty;
            string file_fdkkr = string.Empty;
            string file_fdksa = string.Empty;
            string file_fdksas = string.Empty;
            string file_fdkdes = string.Empty;
            string file_fdkkrs = string.Empty;

            // Dateien prüfen, die in diesem Drittanbieter verarbeitet werden können.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                // Names are compared lower-cased and must match exactly, except the compression
                // file, which matches any name containing "verdichtungskonten" and is read
                // regardless of the faktoren flags. When a name occurs in several subfolders, the
                // last one enumerated wins. The three posting files depend on Chk_Buchungen, and
                // the three *s.csv balance files depend on Chk_Saldenlisten.
                FileInfo fi = new FileInfo(file);
                String theFileName = fi.Name.ToLower();

                if (theFileName.Equals("fdksakp.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        file_fdksakp = fi.FullName;
                    }

                }
                else if (theFileName.Contains("verdichtungskonten"))
                {
                    // Of several files whose names contain "verdichtungskonten", only the last one
                    // enumerated is read.
                    file_Mehrspalter = fi.FullName;
                }
                else if (theFileName.Equals("fdkdekp.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        file_fddekp = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdkkrkp.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        file_fdkrkp = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdkde.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        file_fdkde = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdkkr.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        file_fdkkr = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdksa.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        file_fdksa = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdksas.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        file_fdksas = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdkdes.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        file_fdkdes = fi.FullName;
                    }

                }
                else if (theFileName.Equals("fdkkrs.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        file_fdkkrs = fi.FullName;
                    }

                }
            }

            // Datenfelder bestimmen
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Verdichtungskonten einlesen
            if (!String.IsNullOrEmpty(file_Mehrspalter))
            {
                // DatenfelderErmitteln has just rebuilt the column maps that every reader below
                // depends on. The compression accounts must be loaded now, because DebitorenStamm
                // and KreditorenStamm look up Dict_Verdichtung for each row.
                Verdichtungskonten(file_Mehrspalter);
            }

            // Import der Stammdaten
            if (!String.IsNullOrEmpty(file_fddekp))
            {
                // The master-data readers run before the balance readers because they fill
                // Dict_Beschriftungen, which supplies the balance labels. Their order, debtors,
                // then creditors, then ledger accounts, decides which label wins when converted
                // numbers collide.
                DebitorenStamm(file_fddekp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Import der Stammdaten
            if (!String.IsNullOrEmpty(file_fdkrkp))
            {
                KreditorenStamm(file_fdkrkp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Import der Stammdaten
            if (!String.IsNullOrEmpty(file_fdksakp))
            {
                // Ledger master data also fills ListeStammUnterkonten from account numbers
                // containing a dot.
                SachkontenStamm(file_fdksakp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Import der Buchungen
            if (!String.IsNullOrEmpty(file_fdkde))
            {
                KontenblattDebitoren(file_fdkde, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // faktoren.Abbruch is checked only after each posting reader. When it is set, the
                // remaining posting readers and all balance readers are skipped, and nothing
                // imported so far is removed.
                if (faktoren.Abbruch)
                {
                    return;
                }
            }

            // Import der Buchungen
            if (!String.IsNullOrEmpty(file_fdkkr))
            {
                KontenblattKreditoren(file_fdkkr, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (faktoren.Abbruch)
                {
                    return;
                }
            }

            // Import der Buchungen
            if (!String.IsNullOrEmpty(file_fdksa))
            {
                KontenblattSachkonten(file_fdksa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (faktoren.Abbruch)
                {
                    return;
                }
            }

            // Import der Salden
            if (!String.IsNullOrEmpty(file_fdksas))
            {
                // The balance readers also append carry-forward postings to ListeBuchung, so those
                // entries always come after the regular postings in the list.
                Salden_Sachkonten(file_fdksas, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Import der Salden
            if (!String.IsNullOrEmpty(file_fdkdes))
            {
                Salden_Debitoren(file_fdkdes, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Import der Salden
            if (!String.IsNullOrEmpty(file_fdkkrs))
            {
                Salden_Kreditoren(file_fdkkrs, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        private void Verdichtungskonten(string path)
        {
            int setCounter = 0; // Zeilenzähler
            // Reads the file line by line and stops at the end of file or at the first empty line,
            // so a blank line in the middle ends the import of compression accounts early. The
            // StreamReader is released in the finally block on every exit.
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string line = sr.ReadLine();

                while (!String.IsNullOrEmpty(line))
                {
                    setCounter++;

                    String[] csvarray;
                    StringReader reader;
                    TextFieldParser parser;

                    // Each line is parsed on its own through a StringReader, with ';' as delimiter
                    // and quotes not treated as field enclosures. Quote characters therefore stay
                    // in the fields and are removed afterwards.
                    try
                    {
                        reader = new StringReader(line);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben

                    }
                    catch (Exception ex)
                    {
                        // The catch parses the line again with the same settings. An exception
                        // thrown here is not handled in this method, so it passes through the
                        // finally block to DatenEinlesen.
                        reader = new StringReader(line);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben
                    }


                    try
                    {
                        // For example, the line "\"D10001\";\"4000\"" gives the key "D10001" and
                        // the value "4000". Both parts must be non-empty after quote removal and
                        // trimming.
                        String Konto = csvarray[0].Replace("\"", "").TrimEnd();
                        String Verdichtung = csvarray[1].Replace("\"", "").TrimEnd();

                        if (!String.IsNullOrEmpty(Konto) && !String.IsNullOrEmpty(Verdichtung))
                        {
                            // Duplicate account keys keep the first compression account read and
                            // silently ignore later ones.
                            if (!Dict_Verdichtung.ContainsKey(Konto))
                            {
                                Dict_Verdichtung.Add(Konto, Verdichtung);
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A row with only one field throws on csvarray[1]. The box appears, and
                        // reading continues with the next line.
                        MessageBox.Show(ex.Message, "Verdichtungskonten ermitteln");
                    }


                    line = sr.ReadLine();
                }
            }
            finally
            {
                if (sr != null)
                {
                    ((IDisposable)sr).Dispose();
                }
            }


        }

        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All nine column maps are replaced by new empty dictionaries, so maps from an earlier
            // run never leak into this one. Each map will hold field name to zero-based CSV column
            // index.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();

            string Index = "index.xml";
            List<string> lPfadstruktur = new List<string>();
            //import path
            lPfadstruktur = Directory.EnumerateFiles(faktoren.Path_Import, "fdgobd.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            // Exactly one fdgobd.csv must exist below Path_Import. Zero or several files, or a
            // missing index.xml, only show an error box: the maps stay empty, DatenEinlesen
            // carries on, and every reader then skips all rows because its key-column lookup
            // fails.
            if (lPfadstruktur.Count == 1)
            {
                // DirectoryInfo is built from the file path, and Parent is the folder that
                // contains fdgobd.csv, so index.xml must sit directly beside it.
                DirectoryInfo di = new DirectoryInfo(lPfadstruktur.First());
                di = di.Parent;

                // index.xml auslesen. Beinhaltet die Information über die einzelnen Felder.
                if (File.Exists(Path.Combine(di.FullName, Index)))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    try
                    {
                        xmlDoc.Load(Path.Combine(di.FullName, Index));
                        XmlNode VariableLength;

                        // All Table elements at any depth below any Media element are examined.
                        // The URL test is case-insensitive and uses Contains, so a URL with a
                        // folder part still matches. None of the nine file names is contained in
                        // another, so each table fills at most one map.
                        XmlNodeList Tables = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode Tabelle in Tables)
                        {

                            // The ?? only covers a null InnerText. A Table without a URL child
                            // throws here into the outer catch, and later tables are not examined.
                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksakp.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Every VariableLength child with a Name gets the next index.
                                    // Children without a Name are skipped without advancing the
                                    // index, and a repeated name keeps its first index without
                                    // advancing it either. For example, names KONTO, KONTO_BEZ,
                                    // none, X give 0, 1 and 2, which must equal the column order
                                    // in the CSV.
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        // Existing keys are never overwritten, so a field name
                                        // repeated in the XML keeps the column of its first
                                        // occurrence.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A matching Table without VariableLength throws on
                                    // ChildNodes. That exception is caught here, and continue
                                    // moves on to the next Table, leaving this map empty.
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkdekp.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkrkp.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkde.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkr.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksa.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksas.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkdes.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }

                            if ((Tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkrs.csv"))
                            {
                                VariableLength = Tabelle.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode ochild in VariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = ochild.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(datenfeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                }
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Load or XPath failures end up here. After the box the method returns
                        // normally, and the maps filled before the failure remain in use.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    }
                }
                else
                {
                    // The folder of fdgobd.csv has no index.xml, so all maps stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                lPfadstruktur.Clear();
            }
            else
            {
                // Reached with zero or several fdgobd.csv files below Path_Import.
                MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Counts every line read, including skipped ones, and is passed to ErrorResult as the
            // failing line number.
            int setCounter = 0; // Zeilenzähler
            // The StreamReader is released in the finally block, so the file is closed on every
            // exit, including the early returns after a declined dialog. Reading stops at the end
            // of file or at the first empty line.
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string line = sr.ReadLine();
                while (!String.IsNullOrEmpty(line))
                {
                    setCounter++;
                    Personenkonto Debitor = new Personenkonto();

                    String[] csvarray;
                    StringReader reader;
                    TextFieldParser parser;

                    // Each line is split into fields the same way as in Verdichtungskonten.
                    try
                    {
                        reader = new StringReader(line);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben

                    }
                    catch (Exception ex)
                    {
                        reader = new StringReader(line);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben
                    }

                    try
                    {
                        // A master record is dated at the fiscal-year start and belongs to the new
                        // client number.
                        Debitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Debitor.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Without a KUND_NR column in Dict_Debitoren, every row is skipped.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KUND_NR", out int value_KUND_NR))
                        {
                            // For example, "12345  " becomes "D12345". This prefixed form is what
                            // the converter and the Dict_Verdichtung lookup receive.
                            Debitor.AltKonto = "D" + csvarray[value_KUND_NR].Replace("\"", "").TrimEnd();
                            double TestZahl;
                            if (double.TryParse(Debitor.AltKonto, out TestZahl))
                            {
                                Debitor.AltKonto = TestZahl.ToString();
                            }

                            // The old number is converted with KrWechselAktiv. A non-numeric
                            // result counts as not convertible: the account is flagged Abgelehnt
                            // and added to the static hint list only when no chart change is
                            // active. In both cases the row is dropped.
                            Debitor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitor.AltKonto, faktoren.KrWechselAktiv);
                            double TZ;
                            if (!double.TryParse(Debitor.KONTO, out TZ))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    Debitor.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor);
                                }
                                line = sr.ReadLine();
                                continue;

                            }
                            else
                            {
                                // Multiplikator
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    // A multiplier above 1 scales the account, for example 12345 ×
                                    // 10 = 123450; 0 or 1 leave it unchanged. Convert.ToInt64
                                    // throws for a value such as "123.5", which leads to the row
                                    // error dialog.
                                    Debitor.KONTO = (Convert.ToInt64(Debitor.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                                }

                                // Prüfung der Personenkonten-Länge gegen die neuen Salden-Längen
                                if (Convert.ToInt64(Debitor.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                                    Convert.ToInt64(Debitor.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // The range check runs after multiplication. With bounds 10000
                                    // to 69999, for example, 123450 fails. OK records the account
                                    // in the hint list and skips the row. Any other answer returns
                                    // at once: the finally still closes the file, but the sort
                                    // after the loop does not run.
                                    if (Debitor.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor);
                                    }
                                    else
                                    {
                                        // gib den Speicher frei
                                        return;
                                    }
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }

                        }
                        else
                        {
                            line = sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME1", out int value_KU_NAME1))
                        {
                            // Every text field of the person readers gets the same cleanup: quotes
                            // removed, trailing blanks trimmed, and ”, ™ and á replaced by ö, Ö
                            // and ß.
                            Debitor.BEZEICHNUNG = csvarray[value_KU_NAME1].Replace("\"", "").TrimEnd();
                            Debitor.BEZEICHNUNG = Debitor.BEZEICHNUNG.Replace("”", "ö");
                            Debitor.BEZEICHNUNG = Debitor.BEZEICHNUNG.Replace("™", "Ö");
                            Debitor.BEZEICHNUNG = Debitor.BEZEICHNUNG.Replace("á", "ß");
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME2", out int value_KU_NAME2))
                        {
                            Debitor.BEZEICHNUNG2 = csvarray[value_KU_NAME2].Replace("\"", "").TrimEnd();
                            Debitor.BEZEICHNUNG2 = Debitor.BEZEICHNUNG2.Replace("”", "ö");
                            Debitor.BEZEICHNUNG2 = Debitor.BEZEICHNUNG2.Replace("™", "Ö");
                            Debitor.BEZEICHNUNG2 = Debitor.BEZEICHNUNG2.Replace("á", "ß");
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME3", out int value_KU_NAME3))
                        {
                            Debitor.BEZEICHNUNG3 = csvarray[value_KU_NAME3].Replace("\"", "").TrimEnd();
                            Debitor.BEZEICHNUNG3 = Debitor.BEZEICHNUNG3.Replace("”", "ö");
                            Debitor.BEZEICHNUNG3 = Debitor.BEZEICHNUNG3.Replace("™", "Ö");
                            Debitor.BEZEICHNUNG3 = Debitor.BEZEICHNUNG3.Replace("á", "ß");
                        }


                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_KONTOBZ", out int value_KU_KONTOBZ))
                        {
                            Debitor.KURZBEZ = csvarray[value_KU_KONTOBZ].Replace("\"", "").TrimEnd();
                            Debitor.KURZBEZ = Debitor.KURZBEZ.Replace("”", "ö");
                            Debitor.KURZBEZ = Debitor.KURZBEZ.Replace("™", "Ö");
                            Debitor.KURZBEZ = Debitor.KURZBEZ.Replace("á", "ß");
                            // A row with neither name nor short label is dropped. This test only
                            // runs when KU_KONTOBZ is mapped.
                            if (string.IsNullOrEmpty(Debitor.BEZEICHNUNG) & string.IsNullOrEmpty(Debitor.KURZBEZ))
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_ORT", out int value_KU_ORT))
                        {
                            Debitor.ORT = csvarray[value_KU_ORT].Replace("\"", "").TrimEnd();
                            Debitor.ORT = Debitor.ORT.Replace("”", "ö");
                            Debitor.ORT = Debitor.ORT.Replace("™", "Ö");
                            Debitor.ORT = Debitor.ORT.Replace("á", "ß");
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_STRASSE", out int value_KU_STRASSE))
                        {
                            Debitor.STRASSE = csvarray[value_KU_STRASSE].Replace("\"", "").TrimEnd();
                            Debitor.STRASSE = Debitor.STRASSE.Replace("”", "ö");
                            Debitor.STRASSE = Debitor.STRASSE.Replace("™", "Ö");
                            Debitor.STRASSE = Debitor.STRASSE.Replace("á", "ß");
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_LAND", out int value_KU_LAND))
                        {
                            // Every "DE" in the value is replaced by "D". For example, "DE" gives
                            // LAND "D", and because the trimmed raw value has two characters,
                            // LandIsoCode "DE". Longer or empty values leave LandIsoCode unset.
                            Debitor.LAND = csvarray[value_KU_LAND].Replace("\"", "").Replace("DE", "D").TrimEnd();
                            if (csvarray[value_KU_LAND].Replace("\"", "").TrimEnd().Length == 2)
                            {
                                Debitor.LandIsoCode = csvarray[value_KU_LAND].Replace("\"", "");
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_PLZ", out int value_KU_PLZ))
                        {
                            Debitor.PLZ = csvarray[value_KU_PLZ].Replace("\"", "").TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_POFA", out int value_KU_POFA))
                        {
                            Debitor.POSTFACH = csvarray[value_KU_POFA].Replace("\"", "").TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_STIN", out int value_KU_STIN))
                        {
                            Debitor.USTID = csvarray[value_KU_STIN].Replace("\"", "").TrimEnd();
                        }
                        string Verdichtung = string.Empty;
                        // The lookup uses the prefixed AltKonto, so only compression entries keyed
                        // like "D12345" apply to debtors.
                        if (Dict_Verdichtung.ContainsKey(Debitor.AltKonto))
                        {
                            Verdichtung = Dict_Verdichtung[Debitor.AltKonto];
                        }
                        Debitor.VERDICHTKONTO = Verdichtung;
                        if (!String.IsNullOrEmpty(Debitor.VERDICHTKONTO))
                        {
                            Debitor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Debitor.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            // The compression account is converted with the chart-of-accounts
                            // converter and extended using faktoren. A non-numeric converted value
                            // throws on Convert.ToInt64 and sends the row to the error dialog.
                            Debitor.VerdichtungskontoErweitern(Convert.ToInt64(Debitor.VERDICHTKONTO), faktoren);
                        }

                        Debitor.TypKonto = "D";
                        // The record is added before its label is stored. A later exception in the
                        // same row is not possible at that point, so list and label stay
                        // consistent.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitor);

                        // The label is keyed by the new account number, which is shared with
                        // creditors and ledger accounts; the first holder of a number keeps its
                        // short label.
                        if (!Dict_Beschriftungen.ContainsKey(Debitor.KONTO))
                        {
                            Dict_Beschriftungen.Add(Debitor.KONTO, Debitor.KURZBEZ);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception in the field mapping, such as a column index beyond the
                        // row or a bad number, opens ErrorResult with the exception and the line
                        // number. OK skips the row; any other answer ends the method without the
                        // final sort.
                        if (Debitor.ErrorResult(ex, setCounter) != DialogResult.OK)
                        {
                            // gib den Speicher frei
                            return;
                        }
                        else
                        {
                            line = sr.ReadLine();
                            continue;
                        }
                    }

                    // Advancing here handles all rows that were added. The skip paths above
                    // advance on their own before continue.
                    line = sr.ReadLine();
                }
            }
            finally
            {
                if (sr != null)
                {
                    ((IDisposable)sr).Dispose();
                }
            }

            // Sorts numerically, so "9" comes before "10". Every KONTO is numeric here because
            // rows with a non-numeric account were dropped above.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Faktoren.PrepareData returns all rows already split on ';'. The foreach then lets
            // continue move straight to the next row, without the ReadLine bookkeeping of
            // DebitorenStamm.
            List<String[]> file = Faktoren.PrepareData(path, new String[] { ";" }, encoding);
            int setCounter = 0;

            // setCounter is increased before anything else, so skipped rows count toward the line
            // number given to ErrorResult.
            foreach (string[] csvarray in file)
            {
                setCounter++;
                Personenkonto Kreditor = new Personenkonto();

                try
                {
                    Kreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Kreditor.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LIEF_NR", out int value_LIEF_NR))
                    {
                        Kreditor.AltKonto = "K" + csvarray[value_LIEF_NR].Replace("\"", "").TrimEnd();
                        // Compared lower-cased after the K prefix has been added. The row is
                        // dropped without an entry in the hint list.
                        if (Kreditor.AltKonto.ToLower().Equals("k1t892"))
                        {
                            // Kreditor k1t892 wird übergangen
                            continue;
                        }
                        double TestZahl;
                        if (double.TryParse(Kreditor.AltKonto, out TestZahl))
                        {
                            Kreditor.AltKonto = TestZahl.ToString();
                        }

                        // Same conversion and rejection rule as for debtors: a non-numeric result
                        // is flagged only when no chart change is active, and the row is dropped
                        // either way.
                        Kreditor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Kreditor.AltKonto, faktoren.KrWechselAktiv);
                        double TZ;
                        if (!double.TryParse(Kreditor.KONTO, out TZ))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                Kreditor.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor);
                            }
                            continue;
                        }
                        else
                        {
                            // Multiplikator
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // The multiplier is shared with debtors, so debtor and creditor
                                // numbers are scaled by the same factor.
                                Kreditor.KONTO = (Convert.ToInt64(Kreditor.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                            }

                            // Prüfung der Personenkonten-Länge gegen die neuen Salden-Längen
                            if (Convert.ToInt64(Kreditor.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                                Convert.ToInt64(Kreditor.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Creditor bounds are checked after multiplication. OK logs the
                                // account and skips it; any other answer returns, and the final
                                // sort does not run.
                                if (Kreditor.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor);
                                }
                                else
                                {
                                    // gib den Speicher frei
                                    return;
                                }
                                continue;
                            }
                        }

                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME1", out int value_LI_NAME1))
                    {
                        // Creditor text fields use the LI_* columns with the same character
                        // cleanup as debtors; this reader has no POFA field.
                        Kreditor.BEZEICHNUNG = csvarray[value_LI_NAME1].Replace("\"", "").TrimEnd();
                        Kreditor.BEZEICHNUNG = Kreditor.BEZEICHNUNG.Replace("”", "ö");
                        Kreditor.BEZEICHNUNG = Kreditor.BEZEICHNUNG.Replace("™", "Ö");
                        Kreditor.BEZEICHNUNG = Kreditor.BEZEICHNUNG.Replace("á", "ß");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME2", out int value_LI_NAME2))
                    {
                        Kreditor.BEZEICHNUNG2 = csvarray[value_LI_NAME2].Replace("\"", "").TrimEnd();
                        Kreditor.BEZEICHNUNG2 = Kreditor.BEZEICHNUNG2.Replace("”", "ö");
                        Kreditor.BEZEICHNUNG2 = Kreditor.BEZEICHNUNG2.Replace("™", "Ö");
                        Kreditor.BEZEICHNUNG2 = Kreditor.BEZEICHNUNG2.Replace("á", "ß");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME3", out int value_LI_NAME3))
                    {
                        Kreditor.BEZEICHNUNG3 = csvarray[value_LI_NAME3].Replace("\"", "").TrimEnd();
                        Kreditor.BEZEICHNUNG3 = Kreditor.BEZEICHNUNG3.Replace("”", "ö");
                        Kreditor.BEZEICHNUNG3 = Kreditor.BEZEICHNUNG3.Replace("™", "Ö");
                        Kreditor.BEZEICHNUNG3 = Kreditor.BEZEICHNUNG3.Replace("á", "ß");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_KONTOBZ", out int value_LI_KONTOBZ))
                    {
                        Kreditor.KURZBEZ = csvarray[value_LI_KONTOBZ].Replace("\"", "").TrimEnd();
                        Kreditor.KURZBEZ = Kreditor.KURZBEZ.Replace("”", "ö");
                        Kreditor.KURZBEZ = Kreditor.KURZBEZ.Replace("™", "Ö");
                        Kreditor.KURZBEZ = Kreditor.KURZBEZ.Replace("á", "ß");
                        // A row is dropped when both name and short label are empty, but only if
                        // LI_KONTOBZ is mapped.
                        if (string.IsNullOrEmpty(Kreditor.BEZEICHNUNG) & string.IsNullOrEmpty(Kreditor.KURZBEZ))
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_ORT", out int value_LI_ORT))
                    {
                        Kreditor.ORT = csvarray[value_LI_ORT].Replace("\"", "").TrimEnd();
                        Kreditor.ORT = Kreditor.ORT.Replace("”", "ö");
                        Kreditor.ORT = Kreditor.ORT.Replace("™", "Ö");
                        Kreditor.ORT = Kreditor.ORT.Replace("á", "ß");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_STRASSE", out int value_LI_STRASSE))
                    {
                        Kreditor.STRASSE = csvarray[value_LI_STRASSE].Replace("\"", "").TrimEnd();
                        Kreditor.STRASSE = Kreditor.STRASSE.Replace("”", "ö");
                        Kreditor.STRASSE = Kreditor.STRASSE.Replace("™", "Ö");
                        Kreditor.STRASSE = Kreditor.STRASSE.Replace("á", "ß");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_LAND", out int value_LI_LAND))
                    {
                        // Same country rule as for debtors: every "DE" becomes "D", and only a
                        // two-character raw value fills LandIsoCode.
                        Kreditor.LAND = csvarray[value_LI_LAND].Replace("\"", "").Replace("DE", "D").TrimEnd();
                        if (csvarray[value_LI_LAND].Replace("\"", "").TrimEnd().Length == 2)
                        {
                            Kreditor.LandIsoCode = csvarray[value_LI_LAND].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_PLZ", out int value_LI_PLZ))
                    {
                        Kreditor.PLZ = csvarray[value_LI_PLZ].Replace("\"", "").TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_STIN", out int value_LI_STIN))
                    {
                        Kreditor.USTID = csvarray[value_LI_STIN].Replace("\"", "").TrimEnd();
                    }
                    string Verdichtung = string.Empty;
                    // Compression entries for creditors must be keyed with the K prefix, for
                    // example "K2001".
                    if (Dict_Verdichtung.ContainsKey(Kreditor.AltKonto))
                    {
                        Verdichtung = Dict_Verdichtung[Kreditor.AltKonto];
                    }
                    Kreditor.VERDICHTKONTO = Verdichtung;
                    if (!String.IsNullOrEmpty(Kreditor.VERDICHTKONTO))
                    {
                        Kreditor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Kreditor.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        Kreditor.VerdichtungskontoErweitern(Convert.ToInt64(Kreditor.VERDICHTKONTO), faktoren);
                    }

                    Kreditor.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Kreditor);

                    // Debtors ran first, so a creditor whose converted number equals a debtor
                    // number leaves the debtor's label in place.
                    if (!Dict_Beschriftungen.ContainsKey(Kreditor.KONTO))
                    {
                        Dict_Beschriftungen.Add(Kreditor.KONTO, Kreditor.KURZBEZ);
                    }

                }
                catch (Exception ex)
                {
                    // OK skips the row, and any other answer leaves the method. In that case the
                    // PrepareData list is not cleared and the creditor list stays unsorted.
                    if (Kreditor.ErrorResult(ex, setCounter) != DialogResult.OK)
                    {
                        // gib den Speicher frei
                        return;
                    }
                    else
                    {
                        continue;
                    }
                }
            }

            file.Clear();
            // Sorts numerically by converted account; all KONTO values here passed the numeric
            // check.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are first collected in SachkontenTemp and reduced to one entry per converted
            // number after the loop.
            List<Sachkonto> SachkontenTemp = new List<Sachkonto>();

            // setCounter is passed to ErrorResult but not increased in this reader.
            List<String[]> file = Faktoren.PrepareData(path, new String[] { ";" }, encoding);
            int setCounter = 0;

            foreach (string[] csvarray in file)
            {
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO", out int value_KONTO))
                    {
                        // The ledger account number is not trimmed, unlike the person accounts.
                        Sachkonto.AltKonto = csvarray[value_KONTO].Replace("\"", "").ToString();
                        // Compared lower-cased; such rows are dropped without any hint entry, and
                        // KontenblattSachkonten and Salden_Sachkonten drop the same value.
                        if (Sachkonto.AltKonto.ToLower().Equals("a1b1c"))
                        {
                            continue;
                        }

                        double Konto;
                        // Numeric values lose leading zeros, so "000481" becomes "481".
                        // Non-numeric values stay unchanged and reach the converter as they are.
                        if (double.TryParse(Sachkonto.AltKonto, out Konto))
                        {
                            Sachkonto.AltKonto = Konto.ToString();
                        }

                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out int value_KONTO_BEZ))
                    {
                        // Ledger labels also turn „ into ä, a replacement the person readers do
                        // not apply. KURZBEZ becomes a copy of the cleaned label.
                        Sachkonto.BEZEICHNUNG = csvarray[value_KONTO_BEZ].Replace("\"", "").TrimEnd();
                        Sachkonto.BEZEICHNUNG = Sachkonto.BEZEICHNUNG.Replace("”", "ö");
                        Sachkonto.BEZEICHNUNG = Sachkonto.BEZEICHNUNG.Replace("™", "Ö");
                        Sachkonto.BEZEICHNUNG = Sachkonto.BEZEICHNUNG.Replace("á", "ß");
                        Sachkonto.BEZEICHNUNG = Sachkonto.BEZEICHNUNG.Replace("„", "ä");
                        Sachkonto.KURZBEZ = Sachkonto.BEZEICHNUNG;
                    }

                    String[] Kontonummer;
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    Kontonummer = Sachkonto.KONTO.Split('.');
                    // A converted number with a dot marks a sub-account. For example, "4711.2"
                    // gives KONTO "4711", and the sub-account is created with number "2", the
                    // label, the client number as Int64, Wj_Beginn and the main account. A
                    // non-numeric client number throws here.
                    if (Kontonummer.Length > 1)
                    {
                        Sachkonto.KONTO = Kontonummer[0];
                        // UnterkontoSachkontoErmitteln runs before the numeric check below, so a
                        // sub-account is prepared even if the main account is later rejected; it
                        // is only stored when the row gets past that check.
                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Kontonummer[1], Sachkonto.BEZEICHNUNG, Kontonummer[0]);
                        // Bei Unterkonten darf keine Beschriftung des Sachkontos erfolgen.
                        // Die Beschriftung der Unterkonten erfolgt beim Schreiben in eine fdkvkp.csv
                        Sachkonto.KURZBEZ = "";
                        Sachkonto.BEZEICHNUNG = "";
                    }

                    double TestZahl;
                    // A numeric main account is extended to the target length using faktoren. A
                    // non-numeric one is flagged Abgelehnt and logged unless a chart change is
                    // active, and is then dropped.
                    if (double.TryParse(Sachkonto.KONTO, out TestZahl))
                    {
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto);
                        }

                        continue;
                    }

                    // Typ Sachkonto übergeben
                    Sachkonto.TypKonto = "S";

                    // The comparisons run after Sachkonto_Nummern_Erweitern, so they test the
                    // final account number. Only these two values get KONTENART "0" and SATZART
                    // "KA".
                    if (Sachkonto.KONTO == "91000")
                    {
                        Sachkonto.KONTENART = "0";
                        Sachkonto.SATZART = "KA";
                    }
                    if (Sachkonto.KONTO == "92000")
                    {
                        Sachkonto.KONTENART = "0";
                        Sachkonto.SATZART = "KA";
                    }


                    // A row that reaches this point is kept in the temporary list even if another
                    // row already produced the same KONTO.
                    SachkontenTemp.Add(Sachkonto);
                    // For a sub-account row, KURZBEZ was emptied above, so the main account may be
                    // stored with an empty label.
                    if (!Dict_Beschriftungen.ContainsKey(Sachkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(Sachkonto.KONTO, Sachkonto.KURZBEZ);
                    }

                    // Unterkonten werden immer mitgeschickt und am Ende in die Liste eingetragen.
                    // Die Fütterung der Liste geschieht in der Klasse Unterkonto. Die ist bei anderen Konvertern aber NICHT zu verwenden.
                    if (Unterkonto.SATZARTUKTO == "UK")
                    {

                        // Only an Unterkonto reporting SATZARTUKTO "UK" is stored. Rows without a
                        // dot never call UnterkontoSachkontoErmitteln. Sub-accounts are added
                        // before deduplication, so every row that splits off one keeps it.
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row; any other answer returns before deduplication, and
                    // ListeStammSachkonten then receives nothing from this run.
                    if (Sachkonto.ErrorResult(ex, setCounter) != DialogResult.OK)
                    {
                        // gib den Speicher frei
                        return;
                    }
                    else
                    {
                        continue;
                    }
                }
            }

            file.Clear();

            // doppelte Konten aus der List entfernen
            foreach (var group in SachkontenTemp.GroupBy(k => k.KONTO))
            {
                // GroupBy keeps the first row of each converted number. For example, two old
                // accounts that both convert to 4400 leave only the first one in the list.
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }
            SachkontenTemp.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are sorted by main account, then by sub-account number, both compared
            // as Int64.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        private void KontenblattDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The en-US culture makes '.' the decimal separator for the amounts, independent of
            // the machine's culture.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");

            int setCounter = 0;
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string row = sr.ReadLine();
                // Reading stops at the end of file or at the first empty line. Rows are split in
                // the same way as in Verdichtungskonten.
                while (!String.IsNullOrEmpty(row))
                {
                    setCounter++;
                    Buchung Buchung = new Buchung();
                    Unterkonto Unterkonto = new Unterkonto();

                    string BucDatum_fehler = string.Empty;
                    String[] csvarray;

                    string VonBis_Jahr = string.Empty;
                    string VonBis_Monat = string.Empty;
                    string VonBis_Tag = string.Empty;

                    string BelegDatum_Jahr = string.Empty;
                    string BelegDatum_Monat = string.Empty;
                    string BelegDatum_Tag = string.Empty;
                    string BelegDatum = string.Empty;
                    string Soll_Haben_string = string.Empty;

                    StringReader reader;
                    TextFieldParser parser;

                    try
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben

                    }
                    catch (Exception ex)
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben
                    }

                    try
                    {
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // TypKonto is set before the account mapping because it becomes the
                        // AltKonto prefix.
                        Buchung.TypKonto = "D";

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("DE_KONTO", out int value_DE_KONTO))
                        {
                            // The value is normalised before the prefix is added, so "000123"
                            // becomes "123" and then "D123".
                            Buchung.AltKonto = csvarray[value_DE_KONTO].Replace("\"", "");
                            double TestZahl;
                            if (double.TryParse(Buchung.AltKonto, out TestZahl))
                            {
                                Buchung.AltKonto = TestZahl.ToString();
                            }
                            // Ermitteln_Konto_Eindeutig_Personenkonten works from this prefixed
                            // AltKonto together with faktoren, the old chart and the row's
                            // Unterkonto, and reports failure through Buchung.Abgelehnt.
                            Buchung.AltKonto = Buchung.TypKonto + Buchung.AltKonto;

                            // Aufbau der Personenkonten mit Kürzung um GeschäftsPartnerId
                            // Wird Konto übergeben, wird 1 zurückgegeben wenn es funktioniert hat
                            Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                            // es erfolgt die Ablehnung auf Kontenfehler
                            if (Buchung.Abgelehnt)
                            {
                                // Rejected postings are logged in the static hint list and then
                                // skipped.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                row = sr.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            // Without a DE_KONTO column, every row is skipped.
                            row = sr.ReadLine();
                            continue;
                        }



                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("SA_GEGKTO", out int value_SA_GEGKTO))
                        {
                            // The raw counter account goes into BU_FREIESFELD1 and its converted
                            // form into BU_FREIESFELD2. GEGENKONTO itself is always set to the
                            // clearing account further down.
                            Buchung.AltGegenkonto = csvarray[value_SA_GEGKTO].Replace("\"", "");
                            Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
                            Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCH_DAT", out int value_BUCH_DAT))
                        {
                            string Datum = csvarray[value_BUCH_DAT].Replace("\"", "");
                            // BUCH_DAT is read as yyyyMMdd, so "20230315" becomes "15.03.2023". A
                            // shorter value throws and sends the row to ErrorResult.
                            VonBis_Jahr = Datum.Substring(0, 4);
                            VonBis_Monat = Datum.Substring(4, 2);
                            VonBis_Tag = Datum.Substring(6, 2);
                            Buchung.BUCHUNGSDATUMTAG = VonBis_Tag + "." + VonBis_Monat + "." + VonBis_Jahr;
                            // The check receives the formatted date and faktoren before the
                            // fiscal-year month is derived from Wj_Beginn and the posting date.
                            Buchung.BuchungsDatumTag_Pruefung(Buchung.BUCHUNGSDATUMTAG, faktoren);
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);

                            // DateTime.Parse uses the current culture, which must accept
                            // dd.MM.yyyy for the calendar month and year to come out right.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_NRIN", out int value_BELEG_NR1))
                        {
                            // BELEG_NRIN fills BELEGNR and BELEG_NR fills BELEGNR2.
                            Buchung.BELEGNR = csvarray[value_BELEG_NR1].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_NR", out int value_BELEG_NR2))
                        {
                            Buchung.BELEGNR2 = csvarray[value_BELEG_NR2].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_DAT", out int value_BELEG_DAT))
                        {
                            BelegDatum = csvarray[value_BELEG_DAT].Replace("\"", "");
                            BelegDatum_Jahr = BelegDatum.Substring(0, 4);
                            BelegDatum_Monat = BelegDatum.Substring(4, 2);
                            BelegDatum_Tag = BelegDatum.Substring(6, 2);
                            Buchung.BELEGDATUM = BelegDatum_Tag + "." + BelegDatum_Monat + "." + BelegDatum_Jahr;
                            // BELEG_DAT is sliced the same way as BUCH_DAT, and Convert.ToDateTime
                            // also relies on the current culture reading dd.MM.yyyy.
                            Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BU_USTP", out int value_BU_USTP))
                        {
                            // The BU_USTP value is kept only as free field 3, with quotes removed
                            // and trailing blanks trimmed.
                            Buchung.BU_FREIESFELD3 = csvarray[value_BU_USTP].Replace("\"", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCH_TEXT1", out int value_BUCH_TEXT1))
                        {
                            // Each \x1a control character followed by a blank is turned into a
                            // single blank.
                            Buchung.BUCHUNGSTEXT = csvarray[value_BUCH_TEXT1].Replace("\"", "").Replace("\x1a ", " ") + "";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BU_WERT", out int value_BU_WERT))
                        {
                            Soll_Haben_string = csvarray[value_BU_WERT].Replace("\"", "");
                            if (Soll_Haben_string.Contains("-"))
                            {
                                // A minus anywhere in the value marks a negative amount. For
                                // example, "-150.25" is parsed as 150.25 and negated to -150.25,
                                // which also goes into BetragHaben; a positive value goes into
                                // BetragSoll.
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci) * (-1);
                                Buchung.BetragHaben = Buchung.BETRAG;
                            }
                            else
                            {
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci);
                                Buchung.BetragSoll = Buchung.BETRAG;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCHUNG_SH", out int value_BUCH_SH))
                        {
                            Buchung.BetragVorzeichen = csvarray[value_BUCH_SH].Replace("\"", string.Empty);
                            if (Buchung.BetragVorzeichen.ToLower() == "h")
                            {
                                // An "h" or "H" in BUCHUNG_SH flips BETRAG again but leaves
                                // BetragSoll and BetragHaben unchanged. For example, -150.25 with
                                // "H" ends as 150.25.
                                Buchung.BETRAG *= (-1);
                            }
                        }

                        // Zero amounts, including "0.00", are dropped, and so is a row whose
                        // BU_WERT column is not mapped, because BETRAG then keeps its default.
                        if (Buchung.BETRAG == 0)
                        {
                            row = sr.ReadLine();
                            continue;
                        }

                        // Regular postings from all three posting readers get key "4", while the
                        // carry-forward postings from the balance readers get "7".
                        Buchung.BUCHUNGSSL = "4";

                        // Every regular posting is booked against the clearing account from
                        // faktoren, whatever its original counter account was.
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Debtor, creditor and ledger postings all go into the same ListeBuchung
                        // in file order.
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    }
                    catch (Exception ex)
                    {
                        // OK skips the failing row; any other answer ends this reader, and
                        // DatenEinlesen then checks faktoren.Abbruch.
                        if (Buchung.ErrorResult(ex, setCounter) != DialogResult.OK)
                        {
                            // gib den Speicher frei
                            return;
                        }
                        else
                        {
                            row = sr.ReadLine();
                            continue;
                        }
                    }

                    // Advancing here handles the rows that were added; every skip path reads the
                    // next row itself before continue.
                    row = sr.ReadLine();
                }
            }
            finally
            {
                if (sr != null)
                {
                    ((IDisposable)sr).Dispose();
                }
            }
        }

        private void KontenblattKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Works like KontenblattDebitoren, but with KR_KONTO as the account column and "K" as
            // type and prefix.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");

            int setCounter = 0;
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string row = sr.ReadLine();
                while (!String.IsNullOrEmpty(row))
                {
                    setCounter++;
                    Buchung Buchung = new Buchung();
                    Unterkonto Unterkonto = new Unterkonto();

                    string BucDatum_fehler = string.Empty;
                    String[] csvarray;

                    string VonBis_Jahr = string.Empty;
                    string VonBis_Monat = string.Empty;
                    string VonBis_Tag = string.Empty;

                    string BelegDatum_Jahr = string.Empty;
                    string BelegDatum_Monat = string.Empty;
                    string BelegDatum_Tag = string.Empty;
                    string BelegDatum = string.Empty;
                    string Soll_Haben_string = string.Empty;

                    StringReader reader;
                    TextFieldParser parser;

                    try
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben

                    }
                    catch (Exception ex)
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben
                    }

                    try
                    {
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // TypKonto "K" is used both as the AltKonto prefix and as the posting's
                        // account type.
                        Buchung.TypKonto = "K";

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("KR_KONTO", out int value_KR_KONTO))
                        {
                            // Normalised before prefixing, so "000812" becomes "K812".
                            Buchung.AltKonto = csvarray[value_KR_KONTO].Replace("\"", "");
                            double TestZahl;
                            if (double.TryParse(Buchung.AltKonto, out TestZahl))
                            {
                                Buchung.AltKonto = TestZahl.ToString();
                            }
                            Buchung.AltKonto = Buchung.TypKonto + Buchung.AltKonto;
                            // The test runs after normalisation and prefixing, so it matches the
                            // same value KreditorenStamm and Salden_Kreditoren skip, and the row
                            // leaves no trace.
                            if (Buchung.AltKonto.ToLower().Equals("k1t892"))
                            {
                                // Kreditor k1t892 wird übergangen
                                row = sr.ReadLine();
                                continue;
                            }

                            // Aufbau der Personenkonten mit Kürzung um GeschäftsPartnerId
                            // Wird Konto übergeben, wird 1 zurückgegeben wenn es funktioniert hat
                            Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                            // es erfolgt die Ablehnung auf Kontenfehler
                            if (Buchung.Abgelehnt)
                            {
                                // Rejection logic is the same as for debtor postings: logged in
                                // the hint list and skipped.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                row = sr.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            row = sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("SA_GEGKTO", out int value_SA_GEGKTO))
                        {
                            Buchung.AltGegenkonto = csvarray[value_SA_GEGKTO].Replace("\"", "");
                            Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
                            Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCH_DAT", out int value_BUCH_DAT))
                        {
                            string Datum = csvarray[value_BUCH_DAT].Replace("\"", "");
                            // Posting and document dates use the same yyyyMMdd slicing as the
                            // debtor reader, so a malformed date throws into ErrorResult.
                            VonBis_Jahr = Datum.Substring(0, 4);
                            VonBis_Monat = Datum.Substring(4, 2);
                            VonBis_Tag = Datum.Substring(6, 2);
                            Buchung.BUCHUNGSDATUMTAG = VonBis_Tag + "." + VonBis_Monat + "." + VonBis_Jahr;
                            Buchung.BuchungsDatumTag_Pruefung(Buchung.BUCHUNGSDATUMTAG, faktoren);
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);

                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_NRIN", out int value_BELEG_NR1))
                        {
                            Buchung.BELEGNR = csvarray[value_BELEG_NR1].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_NR", out int value_BELEG_NR2))
                        {
                            Buchung.BELEGNR2 = csvarray[value_BELEG_NR2].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_DAT", out int value_BELEG_DAT))
                        {
                            BelegDatum = csvarray[value_BELEG_DAT].Replace("\"", "");
                            BelegDatum_Jahr = BelegDatum.Substring(0, 4);
                            BelegDatum_Monat = BelegDatum.Substring(4, 2);
                            BelegDatum_Tag = BelegDatum.Substring(6, 2);
                            Buchung.BELEGDATUM = BelegDatum_Tag + "." + BelegDatum_Monat + "." + BelegDatum_Jahr;
                            Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BU_USTP", out int value_BU_USTP))
                        {
                            Buchung.BU_FREIESFELD3 = csvarray[value_BU_USTP].Replace("\"", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCH_TEXT1", out int value_BUCH_TEXT1))
                        {
                            // The text cleanup is the same as for debtor postings.
                            Buchung.BUCHUNGSTEXT = csvarray[value_BUCH_TEXT1].Replace("\"", "").Replace("\x1a ", " ") + "";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BU_WERT", out int value_BU_WERT))
                        {
                            Soll_Haben_string = csvarray[value_BU_WERT].Replace("\"", "");
                            if (Soll_Haben_string.Contains("-"))
                            {
                                // The sign handling is the same: a minus gives a negative BETRAG
                                // and fills BetragHaben, otherwise BetragSoll.
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci) * (-1);
                                Buchung.BetragHaben = Buchung.BETRAG;
                            }
                            else
                            {
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci);
                                Buchung.BetragSoll = Buchung.BETRAG;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCHUNG_SH", out int value_BUCH_SH))
                        {
                            Buchung.BetragVorzeichen = csvarray[value_BUCH_SH].Replace("\"", string.Empty);
                            // The "H" side flips BETRAG only; the Soll and Haben amounts keep
                            // their earlier sign.
                            if (Buchung.BetragVorzeichen.ToLower() == "h")
                            {
                                Buchung.BETRAG *= (-1);
                            }
                        }

                        if (Buchung.BETRAG == 0)
                        {
                            row = sr.ReadLine();
                            continue;
                        }

                        Buchung.BUCHUNGSSL = "4";

                        // Creditor postings are also booked against the shared clearing account.
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Added to the same ListeBuchung after all debtor postings.
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    }
                    catch (Exception ex)
                    {
                        // A declined dialog ends the reader; DatenEinlesen then stops only if
                        // faktoren.Abbruch was set.
                        if (Buchung.ErrorResult(ex, setCounter) != DialogResult.OK)
                        {
                            // gib den Speicher frei
                            return;
                        }
                        else
                        {
                            row = sr.ReadLine();
                            continue;
                        }
                    }

                    row = sr.ReadLine();
                }
            }
            finally
            {
                if (sr != null)
                {
                    ((IDisposable)sr).Dispose();
                }
            }
        }

        private void KontenblattSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Works like the other posting readers, with two differences: the account has no type
            // prefix, and ledger accounts listed by SkipKonto_Check are dropped.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");

            int setCounter = 0;
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string row = sr.ReadLine();
                while (!String.IsNullOrEmpty(row))
                {
                    setCounter++;
                    Buchung Buchung = new Buchung();
                    Unterkonto Unterkonto = new Unterkonto();

                    string BucDatum_fehler = string.Empty;
                    String[] csvarray;

                    string VonBis_Jahr = string.Empty;
                    string VonBis_Monat = string.Empty;
                    string VonBis_Tag = string.Empty;

                    string BelegDatum_Jahr = string.Empty;
                    string BelegDatum_Monat = string.Empty;
                    string BelegDatum_Tag = string.Empty;
                    string BelegDatum = string.Empty;
                    string Soll_Haben_string = string.Empty;

                    StringReader reader;
                    TextFieldParser parser;

                    try
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben

                    }
                    catch (Exception ex)
                    {
                        reader = new StringReader(row);
                        parser = new TextFieldParser(reader);
                        parser.Delimiters = new String[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        csvarray = parser.ReadFields();
                        parser.Dispose();
                        reader.Dispose();
                        reader = null; // Den Speicher freigeben
                    }

                    try
                    {
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // TypKonto "S" marks a ledger posting; unlike the person postings,
                        // AltKonto gets no prefix.
                        Buchung.TypKonto = "S";

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("SA_KONTO", out int value_SA_KONTO))
                        {
                            Buchung.AltKonto = csvarray[value_SA_KONTO].Replace("\"", "");
                            // Compared before normalisation and lower-cased; such rows are dropped
                            // without any hint entry.
                            if (Buchung.AltKonto.ToLower().Equals("a1b1c"))
                            {
                                row = sr.ReadLine();
                                continue;
                            }
                            double Konto;
                            if (double.TryParse(Buchung.AltKonto, out Konto))
                            {
                                // Numeric accounts lose leading zeros, so "000481" becomes "481",
                                // before Ermitteln_Konto_Eindeutig_Sachkonten maps the account.
                                Buchung.AltKonto = Konto.ToString();
                            }

                            // Aufbau der Sachkonten mit Kürzung um GeschäftsPartnerId
                            // Wird Konto übergeben, wird 1 zurückgegeben wenn es funktioniert hat
                            Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                            // es erfolgt die Ablehnung auf Kontenfehler
                            if (Buchung.Abgelehnt)
                            {
                                // Rejected ledger postings are logged and skipped before the
                                // skip-list test runs.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                row = sr.ReadLine();
                                continue;
                            }

                            // Only accounts that passed the mapping reach the skip test, and a
                            // skipped row is not logged anywhere.
                            Boolean skip = false; // Control for AddSkipKonto's
                            double test_double;
                            if (double.TryParse(Buchung.AltKonto, out test_double))
                            {
                                // A numeric AltKonto is checked in its Int64 form; a value such as
                                // "48.1" passes TryParse but makes Convert.ToInt64 throw, which
                                // sends the row to ErrorResult. Non-numeric values are checked as
                                // they are.
                                if (kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString()))
                                {
                                    skip = true;
                                }
                            }
                            else
                            {
                                if (kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto))
                                {
                                    skip = true;
                                }
                            }

                            // A skipped account produces no posting at all.
                            if (skip)
                            {
                                row = sr.ReadLine();
                                continue;
                            }

                        }
                        else
                        {
                            row = sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("SA_GEGKTO", out int value_SA_GEGKTO))
                        {
                            // The counter account is handled as in the person readers: raw into
                            // free field 1, converted into free field 2.
                            Buchung.AltGegenkonto = csvarray[value_SA_GEGKTO].Replace("\"", "");
                            Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
                            Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCH_DAT", out int value_BUCH_DAT))
                        {
                            string Datum = csvarray[value_BUCH_DAT].Replace("\"", "");
                            VonBis_Jahr = Datum.Substring(0, 4);
                            VonBis_Monat = Datum.Substring(4, 2);
                            VonBis_Tag = Datum.Substring(6, 2);
                            Buchung.BUCHUNGSDATUMTAG = VonBis_Tag + "." + VonBis_Monat + "." + VonBis_Jahr;
                            // Dates are sliced as yyyyMMdd and rely on the current culture reading
                            // dd.MM.yyyy.
                            Buchung.BuchungsDatumTag_Pruefung(Buchung.BUCHUNGSDATUMTAG, faktoren);
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);

                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_NRIN", out int value_BELEG_NR1))
                        {
                            Buchung.BELEGNR = csvarray[value_BELEG_NR1].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_NR", out int value_BELEG_NR2))
                        {
                            Buchung.BELEGNR2 = csvarray[value_BELEG_NR2].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_DAT", out int value_BELEG_DAT))
                        {
                            BelegDatum = csvarray[value_BELEG_DAT].Replace("\"", "");
                            BelegDatum_Jahr = BelegDatum.Substring(0, 4);
                            BelegDatum_Monat = BelegDatum.Substring(4, 2);
                            BelegDatum_Tag = BelegDatum.Substring(6, 2);
                            Buchung.BELEGDATUM = BelegDatum_Tag + "." + BelegDatum_Monat + "." + BelegDatum_Jahr;
                            Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BU_USTP", out int value_BU_USTP))
                        {
                            Buchung.BU_FREIESFELD3 = csvarray[value_BU_USTP].Replace("\"", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCH_TEXT1", out int value_BUCH_TEXT1))
                        {
                            Buchung.BUCHUNGSTEXT = csvarray[value_BUCH_TEXT1].Replace("\"", "").Replace("\x1a ", " ") + "";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BU_WERT", out int value_BU_WERT))
                        {
                            Soll_Haben_string = csvarray[value_BU_WERT].Replace("\"", "");
                            if (Soll_Haben_string.Contains("-"))
                            {
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci) * (-1);
                                // The sign comes from the amount string, and BetragHaben or
                                // BetragSoll receive the signed value.
                                Buchung.BetragHaben = Buchung.BETRAG;
                            }
                            else
                            {
                                Buchung.BETRAG = Convert.ToDouble(Soll_Haben_string.Replace("-", string.Empty), ci);
                                Buchung.BetragSoll = Buchung.BETRAG;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCHUNG_SH", out int value_BUCH_SH))
                        {
                            Buchung.BetragVorzeichen = csvarray[value_BUCH_SH].Replace("\"", string.Empty);
                            if (Buchung.BetragVorzeichen.ToLower() == "h")
                            {
                                // BUCHUNG_SH "h" in either case flips only BETRAG.
                                Buchung.BETRAG *= (-1);
                            }
                        }

                        if (Buchung.BETRAG == 0)
                        {
                            row = sr.ReadLine();
                            continue;
                        }

                        Buchung.BUCHUNGSSL = "4";

                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // Ledger postings come after all person postings in ListeBuchung.
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    }
                    catch (Exception ex)
                    {
                        // A declined dialog ends the reader, and DatenEinlesen then checks
                        // faktoren.Abbruch before the balance readers.
                        if (Buchung.ErrorResult(ex, setCounter) != DialogResult.OK)
                        {
                            // gib den Speicher frei
                            return;
                        }
                        else
                        {
                            row = sr.ReadLine();
                            continue;
                        }
                    }
                    row = sr.ReadLine();
                }
            }
            finally
            {
                if (sr != null)
                {
                    ((IDisposable)sr).Dispose();
                }
            }
        }

        private void Salden_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Turns each balance-list row into a Saldo for ListeSaldenSachkonten and, when the
            // opening balance is non-zero, also into a carry-forward posting. Amounts are parsed
            // with the en-US culture.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");
            // Rows come pre-split from Faktoren.PrepareData, so continue simply moves on to the
            // next row.
            List<String[]> file = Faktoren.PrepareData(path, new String[] { ";" }, encoding);
            int setCounter = 0;

            foreach (string[] csvarray in file)
            {
                Sachkonto Sachkonto = new Sachkonto();
                Saldo Saldo = new Saldo();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    // Balances are dated at the fiscal-year end and carry the clearing account as
                    // Gegenkonto.
                    Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    string EB_Seite = string.Empty;
                    string EB_Saldo = string.Empty;
                    string Betrag = string.Empty;

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SA_KONTO", out int value_SA_KONTO))
                    {
                        // The account is read untrimmed; rows with "a1b1c" are dropped, as in the
                        // other ledger readers.
                        Saldo.AltKonto = csvarray[value_SA_KONTO].Replace("\"", "");
                        if (Saldo.AltKonto.ToLower().Equals("a1b1c"))
                        {
                            continue;
                        }
                        double Konto;

                        if (double.TryParse(Saldo.AltKonto, out Konto))
                        {
                            // Leading zeros are removed, so "000481" becomes "481".
                            Saldo.AltKonto = Konto.ToString();
                        }

                        // Convert.ToInt64 throws for a non-numeric AltKonto, so such rows go to
                        // ErrorResult instead of being skipped silently. The chart-of-accounts
                        // converter receives the Int64 text.
                        Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(Saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                        string[] tmp = Saldo.KONTO.Split('.');
                        // A converted number with a dot keeps only the main account, for example
                        // "4711.2" becomes "4711"; the balance is not split per sub-account.
                        if (tmp.Length > 1)
                        {
                            Saldo.KONTO = tmp[0];
                        }
                        long TestZahl;
                        if (!long.TryParse(Saldo.KONTO, out TestZahl))
                        {
                            continue;
                        }

                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("VO_GJSH", out int value_VO_GJSH))
                    {
                        // VO_GJSH gives the side of the opening balance; only an exact uppercase
                        // "H" counts as credit below.
                        EB_Seite = csvarray[value_VO_GJSH].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("VO_GJ", out int value_VO_GJ))
                    {
                        // For example, "500.00" with side "H" gives EbSaldo -500 and EbHaben 500;
                        // without "H" the value stays 500 and goes into EbSoll.
                        Saldo.EbSaldo = Convert.ToDouble(csvarray[value_VO_GJ].Replace("\"", ""), ci);
                        if (!string.IsNullOrEmpty(EB_Seite))
                        {
                            if (EB_Seite.Equals("H"))
                            {
                                Saldo.EbSaldo = Saldo.EbSaldo * (-1);
                            }
                        }

                        // EbHaben always holds a positive amount, and EbSoll receives zero or
                        // positive values.
                        if (Saldo.EbSaldo < 0)
                        {
                            Saldo.EbHaben = Saldo.EbSaldo * (-1);
                        }
                        else
                        {
                            Saldo.EbSoll = Saldo.EbSaldo;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SO_GJ", out int value_SO_GJ))
                    {
                        // A leading minus makes the yearly debit total negative; otherwise the
                        // value is used as parsed.
                        if (csvarray[value_SO_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", ""), ci);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("HA_GJ", out int value_HA_GJ))
                    {
                        // The yearly credit total follows the same sign rule as the debit total.
                        if (csvarray[value_HA_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", ""), ci);
                        }
                    }

                    // The yearly movement is debit minus credit, rounded to two places; for
                    // example 1200 and 300 give 900.
                    Saldo.JahrBewegung = Math.Round((Saldo.JvkzSoll - Saldo.JvkZHaben), 2);
                    // SaldoLetzterMonat gets the two yearly totals and faktoren.
                    Saldo.SaldoLetzterMonat(Saldo.JvkzSoll, Saldo.JvkZHaben, faktoren);
                    // The closing balance is opening balance plus debit minus credit, rounded; for
                    // example -500 + 1200 - 300 = 400.
                    Saldo.EndSaldo = Math.Round((Saldo.EbSaldo + Saldo.JvkzSoll - Saldo.JvkZHaben), 2);

                    string Beschriftung = string.Empty;
                    // The label comes from the master data run earlier; if ledger master data was
                    // not imported, every label here is empty.
                    if (Dict_Beschriftungen.ContainsKey(Saldo.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[Saldo.KONTO];
                    }
                    Saldo.BEZEICHNUNG = Beschriftung;

                    // Typ Sachkonto übergeben
                    Saldo.TypKonto = "S";

                    // The Saldo is stored before the carry-forward decision, so accounts on the
                    // skip list still appear in the balance list.
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldo);

                    // A carry-forward posting is created only for a non-zero opening balance and
                    // when Aufbereitung_Buchungssatz is 0.
                    if (Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung Buchung = new Buchung();
                        Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Buchung.WjMonat = 1;
                        // Wj_Beginn is parsed with the current culture to get the calendar month
                        // and year; WjMonat is fixed at 1.
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.AltKonto = Saldo.AltKonto;
                        Buchung.KONTO = Saldo.KONTO;

                        // Prüfung auf die Sachkonten die geskippt werden sollen. Um Buchungen anlegen zu können, darf das SV nicht geschrieben werden.
                        Boolean skip = false; // Control for AddSkipKonto's
                        double test_double;
                        // The numeric AltKonto is checked in its Int64 form, the same way as in
                        // KontenblattSachkonten.
                        if (double.TryParse(Saldo.AltKonto, out test_double))
                        {
                            if (kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Saldo.AltKonto).ToString()))
                            {
                                skip = true;
                            }
                        }
                        else
                        {
                            if (kontenrahmen_Alt.SkipKonto_Check(Saldo.AltKonto))
                            {
                                skip = true;
                            }
                        }

                        // A skipped account ends the row here, with no posting and no log entry.
                        if (skip)
                        {
                            continue;
                        }

                        // Each carry-forward has document number "SV", counter account
                        // Neu_Skr_Sv_Sach, key "7", document date equal to the fiscal-year start,
                        // and a fixed text.
                        Buchung.BELEGNR = "SV";
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        // BETRAG keeps the sign of the opening balance, for example -500 for a
                        // credit balance of 500.
                        Buchung.BETRAG = Saldo.EbSaldo;
                        Buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row; any other answer ends the reader without sorting the
                    // balance list.
                    if (Saldo.ErrorResult(ex, setCounter) != DialogResult.OK)
                    {
                        // gib den Speicher frei
                        return;
                    }
                    else
                    {
                        continue;
                    }
                }
            }
            file.Clear();

            // Sorts numerically by converted account; every KONTO here went through
            // Convert.ToInt64 or the numeric converter result.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void Salden_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Works like Salden_Sachkonten for debtors, with three differences: the account gets a
            // "D" prefix, there is no skip-list test, and the carry-forward uses the debtor
            // counter account.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");
            List<String[]> file = Faktoren.PrepareData(path, new String[] { ";" }, encoding);
            int setCounter = 0;

            foreach (string[] csvarray in file)
            {
                Sachkonto Sachkonto = new Sachkonto();
                Saldo Saldo = new Saldo();
                try
                {
                    // Balances are dated at the fiscal-year end, and the counter account is the
                    // clearing account.
                    Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    string EB_Seite = string.Empty;
                    string EB_Saldo = string.Empty;
                    string Betrag = string.Empty;

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("DE_KONTO", out int value_DE_KONTO))
                    {
                        // The raw value is prefixed without trimming or removing leading zeros, so
                        // "000123" becomes "D000123".
                        Saldo.AltKonto = "D" + csvarray[value_DE_KONTO].Replace("\"", "");
                        // The prefixed number is converted with the chart-of-accounts converter
                        // and the KrWechselAktiv flag.
                        Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);
                        double TestZahl;
                        // A non-numeric converted account drops the row silently, without an entry
                        // in any hint list.
                        if (!double.TryParse(Saldo.KONTO, out TestZahl))
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("VO_GJSH", out int value_VO_GJSH))
                    {
                        EB_Seite = csvarray[value_VO_GJSH].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("VO_GJ", out int value_VO_GJ))
                    {
                        // The opening balance gets the same side rule: exact "H" negates, negative
                        // values fill EbHaben with the positive amount, and others fill EbSoll.
                        Saldo.EbSaldo = Convert.ToDouble(csvarray[value_VO_GJ].Replace("\"", ""), ci);
                        if (!string.IsNullOrEmpty(EB_Seite))
                        {
                            if (EB_Seite.Equals("H"))
                            {
                                Saldo.EbSaldo = Saldo.EbSaldo * (-1);
                            }
                        }

                        if (Saldo.EbSaldo < 0)
                        {
                            Saldo.EbHaben = Saldo.EbSaldo * (-1);
                        }
                        else
                        {
                            Saldo.EbSoll = Saldo.EbSaldo;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SO_GJ", out int value_SO_GJ))
                    {
                        if (csvarray[value_SO_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", ""), ci);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("HA_GJ", out int value_HA_GJ))
                    {
                        if (csvarray[value_HA_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", ""), ci);
                        }
                    }

                    // Movement and closing balance are computed the same way as for ledger
                    // accounts, each rounded to two places.
                    Saldo.JahrBewegung = Math.Round((Saldo.JvkzSoll - Saldo.JvkZHaben), 2);
                    Saldo.SaldoLetzterMonat(Saldo.JvkzSoll, Saldo.JvkZHaben, faktoren);
                    Saldo.EndSaldo = Math.Round((Saldo.EbSaldo + Saldo.JvkzSoll - Saldo.JvkZHaben), 2);

                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(Saldo.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[Saldo.KONTO];
                    }
                    Saldo.BEZEICHNUNG = Beschriftung;

                    // Typ Debitoren übergeben
                    Saldo.TypKonto = "D";

                    // Labels come from Dict_Beschriftungen, keyed by the converted number that
                    // DebitorenStamm stored.
                    thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldo);

                    // The carry-forward condition is the same as for ledger accounts, but no
                    // skip-list test applies to debtors.
                    if (Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung Buchung = new Buchung();
                        Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Buchung.WjMonat = 1;
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.AltKonto = Saldo.AltKonto;
                        Buchung.KONTO = Saldo.KONTO;
                        Buchung.BELEGNR = "SV";
                        // Debtor carry-forwards use the debtor counter account Neu_Skr_Sv_Deb, key
                        // "7" and document number "SV".
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BETRAG = Saldo.EbSaldo;
                        Buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row; any other answer ends the reader without the final sort.
                    if (Saldo.ErrorResult(ex, setCounter) != DialogResult.OK)
                    {
                        // gib den Speicher frei
                        return;
                    }
                    else
                    {
                        continue;
                    }
                }
            }
            file.Clear();

            // Sorts numerically; every KONTO here passed the numeric test above.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void Salden_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Works like Salden_Debitoren for creditors, with the "K" prefix and the creditor
            // counter account.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");
            List<String[]> file = Faktoren.PrepareData(path, new String[] { ";" }, encoding);
            int setCounter = 0;


            foreach (string[] csvarray in file)
            {
                Sachkonto Sachkonto = new Sachkonto();
                Saldo Saldo = new Saldo();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    string EB_Seite = string.Empty;
                    string EB_Saldo = string.Empty;
                    string Betrag = string.Empty;

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("KR_KONTO", out int value_KR_KONTO))
                    {
                        Saldo.AltKonto = "K" + csvarray[value_KR_KONTO].Replace("\"", "");
                        // The excluded creditor is dropped before conversion, matching
                        // KreditorenStamm and KontenblattKreditoren.
                        if (Saldo.AltKonto.ToLower().Equals("k1t892"))
                        {
                            // Kreditor k1t892 wird übergangen
                            continue;
                        }
                        // The prefixed raw value, for example "K000812", is converted with the
                        // chart-of-accounts converter.
                        Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);
                        double TestZahl;
                        // A non-numeric result drops the row silently.
                        if (!double.TryParse(Saldo.KONTO, out TestZahl))
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("VO_GJSH", out int value_VO_GJSH))
                    {
                        EB_Seite = csvarray[value_VO_GJSH].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("VO_GJ", out int value_VO_GJ))
                    {
                        // Same opening-balance rule as the other balance readers: "H" negates, and
                        // the magnitude goes to EbHaben or EbSoll.
                        Saldo.EbSaldo = Convert.ToDouble(csvarray[value_VO_GJ].Replace("\"", ""), ci);
                        if (!string.IsNullOrEmpty(EB_Seite))
                        {
                            if (EB_Seite.Equals("H"))
                            {
                                Saldo.EbSaldo = Saldo.EbSaldo * (-1);
                            }
                        }

                        if (Saldo.EbSaldo < 0)
                        {
                            Saldo.EbHaben = Saldo.EbSaldo * (-1);
                        }
                        else
                        {
                            Saldo.EbSoll = Saldo.EbSaldo;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SO_GJ", out int value_SO_GJ))
                    {
                        if (csvarray[value_SO_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkzSoll = Convert.ToDouble(csvarray[value_SO_GJ].Replace("\"", ""), ci);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("HA_GJ", out int value_HA_GJ))
                    {
                        if (csvarray[value_HA_GJ].Replace("\"", "").StartsWith("-"))
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", "").Replace("-", string.Empty), ci) * (-1);
                        }
                        else
                        {
                            Saldo.JvkZHaben = Convert.ToDouble(csvarray[value_HA_GJ].Replace("\"", ""), ci);
                        }
                    }

                    // Movement and closing balance are computed the same way, for example 0
                    // opening, 800 debit and 200 credit give 600 for both.
                    Saldo.JahrBewegung = Math.Round((Saldo.JvkzSoll - Saldo.JvkZHaben), 2);
                    Saldo.SaldoLetzterMonat(Saldo.JvkzSoll, Saldo.JvkZHaben, faktoren);
                    Saldo.EndSaldo = Math.Round((Saldo.EbSaldo + Saldo.JvkzSoll - Saldo.JvkZHaben), 2);

                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(Saldo.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[Saldo.KONTO];
                    }
                    // Falls back to an empty label when the creditor has no master record.
                    Saldo.BEZEICHNUNG = Beschriftung;
                    Saldo.TypKonto = "K";

                    thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldo);

                    // Carry-forwards are created under the same condition as for debtors, again
                    // without a skip-list test.
                    if (Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung Buchung = new Buchung();
                        Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Buchung.WjMonat = 1;
                        Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.AltKonto = Saldo.AltKonto;
                        Buchung.KONTO = Saldo.KONTO;
                        Buchung.BELEGNR = "SV";
                        // Creditor carry-forwards use Neu_Skr_Sv_Kred as the counter account and,
                        // like the others, are dated at the fiscal-year start.
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BETRAG = Saldo.EbSaldo;
                        Buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row; any other answer ends the reader without sorting.
                    if (Saldo.ErrorResult(ex, setCounter) != DialogResult.OK)
                    {
                        // gib den Speicher frei
                        return;
                    }
                    else
                    {
                        continue;
                    }
                }
            }
            file.Clear();

            // Sorts the creditor balances numerically by converted account.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
