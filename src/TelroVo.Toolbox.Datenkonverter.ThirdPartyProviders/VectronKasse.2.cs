/*
 * Turns a cash-register data export into client master data, ledger accounts and postings. The
 * export is a set of semicolon CSV files whose columns are described by index.xml. CanConvert and
 * MandantenstammAusWirtschaftsjahr work on the folder before import. DatenEinlesen then finds the
 * CSV files and runs the steps in a fixed order. DatenfelderErmitteln must come first, because
 * every later step finds its columns by name through the maps it fills. BelegeErmitteln fills
 * DictBelege before Buchungssaetze, which posts a row only when its receipt key is there, and
 * Buchungssaetze fills Dict_Kassen_Konten, which Kartenumsaetze needs to find a register's
 * account.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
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
    /// Keeps per-import state in four dictionaries that DatenEinlesen, DatenfelderErmitteln and
    /// BelegeErmitteln reset at the start of a run, so one instance carries results from one
    /// reading step to the next.
    /// </summary>
    internal class VectronKasse : IThirdPartyProvider
    {
        /// <summary>
        /// Receipts from transactions.csv, keyed by register id, BON_ID and Z_NR joined with
        /// underscores; the first row for a key is kept.
        /// </summary>
        private Dictionary<string, Buchung> DictBelege { get; set; }
        /// <summary>
        /// Column name to zero-based position in transactions.csv, taken from index.xml.
        /// </summary>
        private Dictionary<string, int> DictTransactions { get; set; }
        /// <summary>
        /// Register key to its generated transit account number; filled in Buchungssaetze and read
        /// by both posting steps.
        /// </summary>
        private Dictionary<string, long> Dict_Kassen_Konten { get; set; }
        /// <summary>
        /// Column name to zero-based position in payment.csv, taken from index.xml.
        /// </summary>
        private Dictionary<string, int> Dict_KartenUmsatz { get; set; }
        /// <summary>
        /// From here the members give fixed answers to the interface: postings, ledger and general
        /// accounts are enabled and checked, the client part is checked but not enabled, and the
        /// other parts are off. Only Automatically, cbx_Aufbereitung_Enabled and
        /// Buchungskreisverwaltung can be set.
        /// </summary>
        public string Aufbereitungsart => "Automatikbuchung";
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => true;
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
        public bool skipKonten_Standard => true;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// With no ToString override this is the full type name; callers take the text after the
        /// last dot as the bare class name for the provider field and the error text.
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Matches on the lower-cased file name only, so the files may lie in any folders of the
        /// list. All four names must appear at least once. transactions.csv and payment.csv are not
        /// required here, though DatenEinlesen reads them when they are present.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string strFile_transactions_vat = "transactions_vat.csv";
            string strFile_index = "index.xml";
            string strFile_cashregister = "cashregister.csv";
            string strFile_cashpointclosing = "cashpointclosing.csv";
            bool Check_strFile_transactions_vat = false;
            bool Check_strFile_index = false;
            bool Check_strFile_cashregister = false;
            bool Check_strFile_cashpointclosing = false;
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fi = new(item);
                if (fi.Name.ToLower().Equals(strFile_transactions_vat))
                    Check_strFile_transactions_vat = true;
                if (fi.Name.ToLower().Equals(strFile_index))
                    Check_strFile_index = true;
                if (fi.Name.ToLower().Equals(strFile_cashregister))
                    Check_strFile_cashregister = true;
                if (fi.Name.ToLower().Equals(strFile_cashpointclosing))
                    Check_strFile_cashpointclosing = true;
            }

            if (Check_strFile_transactions_vat & Check_strFile_index & Check_strFile_cashregister & Check_strFile_cashpointclosing)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Returns the provider names this class serves; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Vectron Kassensystem", "bluepos" };
        }

        public bool SetControls(string ProviderName)
        {
            bool erg = false;
            EmbeddedProvider();
            // True only on an exact, case-sensitive match of ProviderName with one of the embedded
            // names; an unknown or null name yields false.
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    erg = true;
                    break;
                }
            }
            return erg;
        }

        /// <summary>
        /// Builds a one-element list with the client record for the folder PathZeitraum. Manual
        /// detection validates the input first; otherwise the input counts as valid. The address
        /// comes from the first data row of cashpointclosing.csv and the fiscal period from the
        /// dates of all its rows. A saved dtb_mandant2.csv anywhere below the folder is applied
        /// last.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse MyResult = new();
            List<Mandantenstamm> mtsListe = new();
            Mandantenstamm mts = new();
            //ermittelt ob Eingabe korrekt ist                  
            if (ErkennungArt == "manuell")
                MyResult.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mts);
            else
                mts.Result = true;
            //nicht erfolgreich
            if (!mts.Result)
            {
                // On a failed check the list gets a record with an empty client number when
                // ErrorResult answers OK. Any other answer falls through to the saved-data check
                // below and returns the failed record as it is.
                if (MyResult.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mts.Mandantennummer = string.Empty;
                    mtsListe.Add(mts);
                    return mtsListe;
                }
            }
            //erfolgreich
            else
            {
                //Verzeichnisdaten ermitteln
                string filenameCashpointclosing = "cashpointclosing.csv";
                // Searches all subfolders. More than one cashpointclosing.csv means several
                // periods in one folder, and the record is then locked by Result false and an
                // empty client number.
                List<string> dirs = [.. Directory.EnumerateFiles(PathZeitraum, filenameCashpointclosing.ToLower(), SearchOption.AllDirectories)];
                List<string> Zeilen = [];
                //prüfen auf Anzahl der Wirtschaftsjahre 
                if (dirs.Count > 1)
                {
                    //wenn mehrere Jahre vorhanden sind, Mandantenstamm sperren 
                    var volltext = mts.Error_AnzahlJahre_Result(dirs.Count, NameDerKlasse.Split('.').Last()).ToString();
                    dirs.Clear();
                    mts.Mandantennummer = string.Empty;
                    mts.Result = false;
                    mtsListe.Add(mts);
                    return mtsListe;
                }

                try
                {
                    dirs = [.. Directory.EnumerateFiles(PathZeitraum, filenameCashpointclosing.ToLower(), SearchOption.AllDirectories)];
                    if (dirs.Count > 0)
                    {
                        FileInfo fi = new(dirs[0]);

                        // Skip(1) drops the header line, so Zeilen[0] is the first data row. A
                        // file with no data row throws here, and the catch below leaves the
                        // address fields unset while Result keeps the value set earlier.
                        Zeilen = File.ReadAllLines(dirs[0], encoding).Skip(1).ToList(); // we read lines
                        var content = Zeilen[0];
                        string[] csvLine;
                        StringReader? reader;
                        try
                        {

                            // The row is parsed first with quoted fields. If TextFieldParser
                            // throws on it, for example on a stray quote inside a field, the row
                            // is parsed again with quotes treated as plain text, and the Replace
                            // calls below strip any quotes left over.
                            reader = new StringReader(content);
                            Microsoft.VisualBasic.FileIO.TextFieldParser csvReader
                                = new(reader)
                            {
                                Delimiters = [";"],
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = true
                            };
                            csvLine = csvReader.ReadFields();
                            csvReader.Dispose();
                            reader.Dispose();
                            reader = null;
                        }
                        catch (Exception)
                        {
                            reader = new StringReader(content);
                            Microsoft.VisualBasic.FileIO.TextFieldParser csvReader
                                = new(reader)
                            {
                                Delimiters = [";"],
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = false
                            };
                            csvLine = csvReader.ReadFields();
                            csvReader.Dispose();
                            reader.Dispose();
                            reader = null;
                        }

                        // Fixed positions 7 to 13 hold name, street, postal code, city, country,
                        // tax number and VAT id, and a country DEU becomes D. A row with fewer
                        // fields throws part way through, and the catch keeps the fields set up to
                        // that point.
                        mts.Name1 = csvLine[7].Replace("\"", string.Empty);
                        mts.Kurzbezeichnung = mts.Name1;
                        mts.Strasse = csvLine[8].Replace("\"", string.Empty);
                        mts.Plz = csvLine[9].Replace("\"", string.Empty);
                        mts.Ort = csvLine[10].Replace("\"", string.Empty);
                        mts.EuLand = csvLine[11].Replace("\"", string.Empty).Replace("DEU", "D");
                        mts.SteuerNummer = csvLine[12].Replace("\"", string.Empty);
                        mts.UstID = csvLine[13].Replace("\"", string.Empty);
                        // The folder of the found file becomes the original data path.
                        mts.PathOriginalFibu = fi.DirectoryName;
                        mts.Provider = NameDerKlasse.Split('.').Last();
                        mts.Result = true;
                    }
                }
                catch (Exception)
                {
                }



                try
                {
                    //nicht error sicher
                    List<DateTime> DateTimeAll = [];
                    // Each data row contributes the first day of its month. Column 1 holds a
                    // timestamp that is split at T and at the dashes; for example
                    // 2023-05-17T10:00:00 becomes 01.05.2023 and is parsed with the current
                    // culture. Rows without three date parts or with an unparsable date are
                    // ignored.
                    foreach (var item in Zeilen)
                    {
                        string[] csvLine;
                        StringReader? reader;
                        try
                        {
                            reader = new StringReader(item);
                            Microsoft.VisualBasic.FileIO.TextFieldParser csvReader
                                = new(reader)
                            {
                                Delimiters = [";"],
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = true
                            };
                            csvLine = csvReader.ReadFields();
                            csvReader.Dispose();
                            reader.Dispose();
                            reader = null;
                        }
                        catch (Exception)
                        {
                            reader = new StringReader(item);
                            Microsoft.VisualBasic.FileIO.TextFieldParser csvReader
                                = new(reader)
                            {
                                Delimiters = [";"],
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = false
                            };
                            csvLine = csvReader.ReadFields();
                            csvReader.Dispose();
                            reader.Dispose();
                            reader = null;
                        }

                        var datetimestamp = csvLine[1].Split(new[] { 'T' })[0].Split(new[] { '-' });
                        if (datetimestamp.Length == 3)
                        {
                            var year = datetimestamp[0];
                            var month = datetimestamp[1];
                            var day = datetimestamp[2];
                            if (DateTime.TryParse("01." + month + "." + year, out DateTime DTP))
                                DateTimeAll.Add(DTP);
                        }
                    }
                    //Wirtschaftsjahr ist von der ersten Buchung bis zum letzten Datum                    
                    if (DateTimeAll.Count > 0)
                    {
                        // Example: rows from March 2023 to February 2024 give Jahr 2023 and
                        // WjBeginn 01.03.2023 in the current short date format. They also give
                        // WjEndeMonat 2, WjEndeJahr 2024, WjEndeTag 29 from DaysInMonth, and
                        // WjEnde 29.2.2024, with the month written without a leading zero.
                        mts.Jahr = Convert.ToString(DateTimeAll.Min().Year);
                        mts.WjBeginn = Convert.ToString(DateTimeAll.Min().ToShortDateString());
                        mts.WjEndeMonat = Convert.ToString(DateTimeAll.Max().Month);
                        mts.WjEndeJahr = Convert.ToString(DateTimeAll.Max().Year);
                        mts.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mts.WjEndeJahr), Convert.ToInt32(mts.WjEndeMonat)).ToString();
                        mts.WjEnde = mts.WjEndeTag + "." + mts.WjEndeMonat + "." + mts.WjEndeJahr;
                    }
                }
                catch (Exception)
                {
                }
                dirs.Clear();
                Zeilen.Clear();
            }
            //neue Stammdaten?
            List<string> dirs2 = [.. Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories)]; //Mandantenstamm?
            // Saved client data in dtb_mandant2.csv, searched in all subfolders, is passed to
            // MandantenstammGespeichert after the export values were set. This is also reached
            // after a failed check whose ErrorResult was not OK.
            if (dirs2.Count > 0)
            {
                mts.MandantenstammGespeichert(mts, dirs2);
            }
            mtsListe.Add(mts);
            return mtsListe;
        }
        /// <summary>
        /// Encoding for every file read in this class; UTF-8 unless a caller sets it.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;
        /// <summary>
        /// Entry point of the import. Files are found by exact lower-cased name anywhere under
        /// Path_Import, and a later file with the same name replaces an earlier path. Get_SSL runs
        /// before the posting steps, which look up tax keys in kontenrahmen_Alt.Dict_SSL.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string pathCashregister = string.Empty;
            string pathTransaction_Vat = string.Empty;
            string pathTransactions = string.Empty;
            string pathPayment = string.Empty;
            // Both maps are recreated per run. Dict_Kassen_Konten stays empty unless
            // Buchungssaetze runs, and in that case Kartenumsaetze finds no register account and
            // skips every row.
            Dict_Kassen_Konten = [];
            DictBelege = [];
            //pathbuchungssätze ermitteln
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo fi = new(item);
                var DateiName = fi.Name.ToLower();
                if (DateiName.Equals("transactions_vat.csv"))
                {
                    // Each path is set only when postings are selected; without Chk_Buchungen only
                    // the column maps are built and no CSV is read.
                    if (faktoren.Chk_Buchungen )
                        pathTransaction_Vat = fi.FullName;
                }                
                else if (DateiName.Equals("transactions.csv"))
                {
                    if (faktoren.Chk_Buchungen )
                        pathTransactions= fi.FullName;
                }
                else if (DateiName.Equals("cashregister.csv"))
                {
                    if (faktoren.Chk_Buchungen )
                        pathCashregister = fi.FullName;
                }
                else if (DateiName.Equals("payment.csv"))
                {
                    if (faktoren.Chk_Buchungen )
                        pathPayment = fi.FullName;
                }
            }            
            //SSL ermitteln
            kontenrahmen_Alt.Get_SSL(faktoren);

            //datenfelder ermitteln
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            //BelegeErmitteln
            if (!string.IsNullOrEmpty(pathTransactions))
                BelegeErmitteln(pathTransactions, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            //Buchungssätze
            if (!string.IsNullOrEmpty(pathTransaction_Vat))
                Buchungssaetze(pathCashregister, pathTransaction_Vat, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // Must run after Buchungssaetze, because card rows take their account from the
            // register accounts created there.
            if (!string.IsNullOrEmpty(pathPayment))
                Kartenumsaetze(pathCashregister, pathPayment, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Reads index.xml from any subfolder of Path_Import. For each Table whose URL names one of
        /// the four CSV files, it maps each column Name to its zero-based position under
        /// VariableLength. All four maps are recreated first, so without an index.xml they stay
        /// empty and the two posting steps skip every row.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = [];
            thirdPartyProvidersImport.Dict_Buchungen = [];
            DictTransactions = [];
            Dict_KartenUmsatz = [];

            List<string> dirs = [.. Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), SearchOption.AllDirectories)];
            if (dirs.Count > 0)
            {
                DirectoryInfo di = new(dirs.First());
                var path = di.Parent;
                if (File.Exists(Path.Combine(dirs[0])))
                {
                    XmlDocument doc = new();
                    // With no resolver the document does not fetch external DTDs or entities while
                    // it loads.
                    doc.XmlResolver = null;
                    //Exception bei falscher Datei
                    try
                    {
                        doc.Load(Path.Combine(dirs[0]));
                        // Selects every Table below a Media element at any depth. A Table without
                        // a URL child throws, which ends the whole loop in the outer catch and
                        // empties all maps.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            #region cashregister
                            // Uses Contains on the lower-cased URL, so a path before the file name
                            // still matches. transactions_vat.csv does not contain the text
                            // transactions.csv, so those two tables stay apart.
                            if (node.SelectSingleNode("URL").InnerText != null && node.SelectSingleNode("URL").InnerText.ToLower().Contains("cashregister.csv"))
                            {
                                var xmlLogin = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // z counts the children in order and gives the column
                                    // position. A duplicate name keeps its first position but
                                    // still advances z, while a child without a Name element is
                                    // skipped without advancing it. A missing VariableLength
                                    // throws, and continue moves on to the next Table.
                                    var z = 0;
                                    foreach (XmlNode item in xmlLogin.ChildNodes)
                                    {
                                        Datenfeld df = new();
                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;//Sachkontenstamm
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(df.Feld))
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Feld, z);
                                        z++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region transactions_vat
                            // Same mapping for transactions_vat.csv, into Dict_Buchungen, which
                            // the posting step reads.
                            if (node.SelectSingleNode("URL").InnerText != null && node.SelectSingleNode("URL").InnerText.ToLower().Contains("transactions_vat.csv"))
                            {
                                var xmlLogin = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var z = 0;
                                    foreach (XmlNode item in xmlLogin.ChildNodes)
                                    {
                                        Datenfeld df = new();
                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(df.Feld))
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, z);
                                        z++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region transactions
                            // Same mapping into DictTransactions, which BelegeErmitteln reads.
                            if (node.SelectSingleNode("URL").InnerText != null && node.SelectSingleNode("URL").InnerText.ToLower().Contains("transactions.csv"))
                            {
                                var xmlLogin = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var z = 0;
                                    foreach (XmlNode item in xmlLogin.ChildNodes)
                                    {
                                        Datenfeld df = new();
                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!DictTransactions.ContainsKey(df.Feld))
                                            DictTransactions.Add(df.Feld, z);
                                        z++;
                                    }

                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region payment
                            // Same mapping into Dict_KartenUmsatz. Errors here are swallowed, and
                            // because this is the last block the loop moves on to the next Table,
                            // as continue does above.
                            if (node.SelectSingleNode("URL").InnerText != null && node.SelectSingleNode("URL").InnerText.ToLower().Contains("payment.csv"))
                            {
                                var xmlLogin = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var z = 0;
                                    foreach (XmlNode item in xmlLogin.ChildNodes)
                                    {
                                        Datenfeld df = new();
                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;//Kartenumsatz
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!Dict_KartenUmsatz.ContainsKey(df.Feld))
                                            Dict_KartenUmsatz.Add(df.Feld, z);
                                        z++;
                                    }

                                }
                                catch (Exception)
                                {
                                }
                            }
                            #endregion
                        }
                    }
                    catch (Exception XMLError)
                    {
                        // A malformed index.xml shows a message. All maps are then emptied, so
                        // the later steps find no columns and produce no postings.
                        thirdPartyProvidersImport.Dict_Sachkonten.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        DictTransactions.Clear();
                        Dict_KartenUmsatz.Clear();
                        MessageBox.Show(XMLError.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                dirs.Clear();
            }
        }

        /// <summary>
        /// Collects the receipts of transactions.csv into DictBelege, so Buchungssaetze can take
        /// the operator name and accept only rows with a matching receipt. Opening-balance rows and
        /// rows whose BON_TYP is not Beleg are dropped, both compared without quotes and
        /// case-insensitively. Each filter applies only when its column is in DictTransactions.
        /// </summary>
        private void BelegeErmitteln(string pathBelege, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            DictBelege = [];
            // Amounts use the German format: 12,50 is read as 12.5 and then rounded to two places.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            // The rows come back as field arrays split at semicolons; the first one is the header
            // and is skipped below.
            var Zeilen = Faktoren.PrepareData(pathBelege, new string[] { ";" }, encoding);
            var buchungszaehler = 0;
            foreach (var items in Zeilen.Skip(1))
            {
                Buchung bu = new();
                int AT;
                string keyKasseId = string.Empty;
                string keybelegnr = string.Empty;
                string keyBuchungstext = string.Empty;
                buchungszaehler++;
                try
                {
                    //Mandanten-ID
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (DictTransactions.TryGetValue("BON_NAME", out AT) && items[AT].Replace("\"", "").ToLower().Equals("anfangsbestand")) continue;
                    if (DictTransactions.TryGetValue("BON_TYP", out AT) && !items[AT].Replace("\"", "").ToLower().Equals("beleg")) continue;
                    // keyKasseId stays empty when Z_KASSE_ID is not mapped, so the key then starts
                    // with an underscore.
                    if (DictTransactions.TryGetValue("Z_KASSE_ID", out AT))
                        keyKasseId = items[AT].Replace("\"", "");
                    if (DictTransactions.TryGetValue("BON_ID", out AT))
                        bu.BELEGNR = (items[AT].Replace("\"", ""));
                    if (DictTransactions.TryGetValue("Z_NR", out AT))
                        bu.BUCHUNGSTEXT = (items[AT].Replace("\"", "")).Replace(";", "-");
                    if (DictTransactions.TryGetValue("BEDIENER_NAME", out AT))
                        bu.BU_FREIESFELD1 = (items[AT].Replace("\"", "")).Replace(";", "-");
                    if (DictTransactions.TryGetValue("UMS_BRUTTO", out AT))
                        bu.BETRAG = Math.Round(Convert.ToDouble(items[AT].Replace("\"", ""), ci), 2);
                    // Receipts with a gross amount of zero are not stored.
                    if (bu.BETRAG == 0) continue;
                    // Example key: register 1, receipt 4711 and Z number 12 give 1_4711_12.
                    // Buchungssaetze builds the same key from its own file.
                    bu.SortNumber = keyKasseId + "_" + bu.BELEGNR + "_" + bu.BUCHUNGSTEXT;
                    if (!DictBelege.ContainsKey(bu.SortNumber)) DictBelege.Add(bu.SortNumber, bu);
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failing row. OK skips the row and goes on; any
                    // other answer ends the method and leaves DictBelege with the receipts read so
                    // far.
                    if (bu.ErrorResult(ex, buchungszaehler).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            Zeilen.Clear();
        }

        /// <summary>
        /// Creates the revenue accounts and one transit account per register. It then turns rows of
        /// transactions_vat.csv into postings from the register's account against a revenue account
        /// chosen by tax key. Only Skr_Neu 3 or 4 is handled; any other value shows a message and
        /// creates nothing.
        /// </summary>
        private void Buchungssaetze(string pathKassenstamm, string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            //bluepos
            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {
                var Zeilen = Faktoren.PrepareData(pathBuchungen, new string[] { ";" }, encoding);
                var kassenkontoZaeher = 0;
                long Multi = 1;
                // Multi scales the four-digit base numbers to the account length of the new chart.
                // Length 4 gives 1, each further digit multiplies by 10 up to 100000000000 for
                // length 15, and any other length keeps 1. Example: length 6 gives Multi 100, so
                // 1360 becomes 136000 and 8400 becomes 840000.
                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(4))
                    Multi = 1;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(5))
                    Multi = 10;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(6))
                    Multi = 100;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(7))
                    Multi = 1000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(8))
                    Multi = 10000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(9))
                    Multi = 100000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(10))
                    Multi = 1000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(11))
                    Multi = 10000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(12))
                    Multi = 100000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(13))
                    Multi = 1000000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(14))
                    Multi = 10000000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(15))
                    Multi = 100000000000;
                //Geldtransitkonten
                long sklKontoTransit = 1360 * Multi;
                //Erloese                
                long sklKonto19prozent = 8400 * Multi;//SKR03
                long sklKonto7prozent = 8300 * Multi;//SKR03
                long sklKontofrei = 8000 * Multi;
                //SKR04
                if (faktoren.Skr_Neu.Equals("4"))
                {
                    // Skr_Neu 4 uses other base numbers; with Multi 100 these become 146000,
                    // 440000, 430000 and 400000.
                    sklKontoTransit = 1460 * Multi;
                    sklKonto19prozent = 4400 * Multi;
                    sklKonto7prozent = 4300 * Multi;
                    sklKontofrei = 4000 * Multi;
                }
                // The base is kept so that each register account is base plus counter, not a step
                // from the previous account.
                long sklKontoTransitBasis = sklKontoTransit;
                const string bez7Konto = "Umsatz_Ermaessigt ";
                const string bez19Konto = "Umsatz_Regelsatz ";
                const string bezFrei = "Umsatz_Frei ";
                Sachkonto sk = new();
                //7% Konto
                sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                sk.AltKonto = sklKonto7prozent.ToString();
                sk.KONTO = sk.AltKonto;
                sk.KURZBEZ = bez7Konto;
                sk.BEZEICHNUNG = sk.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                //19% Konto
                sk = new() {
                    BUCHUNGSDATUMTAG = faktoren.Wj_Beginn,
                    MANDANT = faktoren.Mandant_Nummer_Neu,
                    AltKonto = sklKonto19prozent.ToString(),
                    KONTO = sklKonto19prozent.ToString(),
                    KURZBEZ = bez19Konto,
                    BEZEICHNUNG = bez19Konto
                };
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                //frei Konto
                sk = new()
                {
                    BUCHUNGSDATUMTAG = faktoren.Wj_Beginn,
                    MANDANT = faktoren.Mandant_Nummer_Neu,
                    AltKonto = sklKontofrei.ToString(),
                    KONTO = sklKontofrei.ToString(),
                    KURZBEZ = bezFrei,
                    BEZEICHNUNG = bezFrei
                };
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                //Kassenstamm?
                if (Zeilen.Count > 0)
                {
                    // Registers are taken from column 0 of the posting file itself, header
                    // skipped, and each new value gets the next transit account in file order.
                    // Postings later look up the register by the Z_KASSE_ID column, so only values
                    // equal to a column-0 value find an account.
                    foreach (var items in Zeilen.Skip(1))
                    {
                        var AkB = items[0];
                        //Sachkonto erzeugen
                        if (!Dict_Kassen_Konten.ContainsKey(AkB))
                        {
                            sk = new();
                            // The counter is added to the base account number. With Multi 100 the
                            // accounts are 136000, 136001 and 136002 for the first three registers.
                            sklKontoTransit = sklKontoTransitBasis + kassenkontoZaeher;
                            sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                            sk.AltKonto = sklKontoTransit.ToString();
                            sk.KONTO = sklKontoTransit.ToString();
                            // The counter starts at 0, so the first register is named Geldtransit
                            // 0.
                            sk.KURZBEZ = "Geldtransit " + kassenkontoZaeher.ToString();
                            sk.BEZEICHNUNG = sk.KURZBEZ;
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                            Dict_Kassen_Konten.Add(AkB, sklKontoTransit);
                            kassenkontoZaeher++;
                        }
                    }
                    Zeilen.Clear();
                    // Sorts all ledger accounts numerically by KONTO; every KONTO in the list must
                    // parse as a whole number, or Convert.ToInt64 throws.
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
                    //Buchungen   
                    Zeilen = Faktoren.PrepareData(pathBuchungen, new string[] { ";" }, encoding);
                    var buchungszaehler = 0;
                    foreach (var items in Zeilen.Skip(1))
                    {
                        Buchung bu = new();
                        Unterkonto uk = new();
                        string keyKonto;
                        double BetragUst = 0;
                        buchungszaehler++;
                        //durch verschiedene Kontenrahmen wird evtl. skippen nicht funktionieren (try)                        
                        try
                        {
                            //Mandanten-ID
                            bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                            int value;
                            // Rows are skipped when Z_KASSE_ID is not in the map or when their
                            // register has no transit account.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_KASSE_ID", out value))
                            {
                                keyKonto = items[value].Replace("\"", "");
                                if (Dict_Kassen_Konten.TryGetValue(keyKonto, out long Import))
                                    bu.AltKonto = Dict_Kassen_Konten[keyKonto].ToString();
                                if (string.IsNullOrEmpty(bu.AltKonto))
                                    continue;
                                // Parsing to double and back normalises the number before the skip
                                // check; for example 0136000 becomes 136000.
                                if (double.TryParse(bu.AltKonto, out double DResult))
                                    bu.AltKonto = DResult.ToString();
                                bool skip = false;
                                //Pruefung auf Skippung eines Kontos hinter dem Beginn der Zahlen (in der Regel beim SKR03) => z.B. 1115
                                if (double.TryParse(bu.AltKonto, out double result))
                                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                                else
                                    //Alle nicht auf Zahlen begrenzten Konten werden überprüft
                                    skip = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                                // Accounts on the old chart's skip list produce no posting.
                                if (skip)
                                    continue;
                                // Ermitteln_Konto maps the transit account to the new chart. A
                                // rejected account goes to the shared hint list instead of the
                                // postings.
                                bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                if (bu.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                    continue;
                                }
                            }
                            else
                                continue;
                            //Datum
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_ERSTELLUNG", out value))
                            {
                                // The Z_ERSTELLUNG entry only enables this step; the timestamp
                                // itself is read from column 1. Example: 2023-05-17T08:15:00 gives
                                // BELEGDATUM 17.05.2023, posting day 01.05.2023, calendar month 5
                                // and year 2023. A value that fails to parse leaves all date
                                // fields unset, and the row can still be posted.
                                var datetimestamp = items[1].Split(new[] { 'T' })[0].Split(new[] { '-' });
                                if (datetimestamp.Length == 3)
                                {
                                    var year = datetimestamp[0];
                                    var month = datetimestamp[1];
                                    var day = datetimestamp[2];
                                    if (DateTime.TryParse(day + "." + month + "." + year, out DateTime DTP))
                                    {                                        
                                        bu.BELEGDATUM = day + "." + month + "." + year;
                                        bu.BUCHUNGSDATUMTAG = "01." + month + "." + year;
                                        bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                        bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                        bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                    }
                                }
                            }
                            //Betrag
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_BRUTTO", out value))
                                bu.BETRAG = Math.Round(Convert.ToDouble(items[value].Replace("\"", ""), ci), 2);
                            // A gross amount of zero drops the row.
                            if (bu.BETRAG == 0) continue;                            
                            //Betrag Bon in ust
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_UST", out value))
                                BetragUst = Math.Round(Convert.ToDouble(items[value].Replace("\"", ""), ci), 2);
                            //Belegnr.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_ID", out value))
                                bu.BELEGNR = (items[value].Replace("\"", ""));
                            //Buchungstext
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_NR", out value))
                                bu.BUCHUNGSTEXT = (items[value].Replace("\"", "")).Replace(";", "-");
                            // The old tax key is parsed with the current culture and mapped
                            // through Dict_SSL. New key 3 posts against sklKonto19prozent, 2
                            // against sklKonto7prozent and 1 against sklKontofrei. Any other
                            // mapped key, an unmapped key or a non-numeric key posts against the
                            // clearing account with posting key 4. The last two cases are also
                            // recorded once each in Dict_SSL_Fehlende. Without a UST_SCHLUESSEL
                            // column no contra account is set.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SCHLUESSEL", out value))
                            {
                                var SSL = items[value].Replace("\"", "");
                                if (double.TryParse(SSL, out double test))
                                {
                                    Double SSL_ALT = test;
                                    if (kontenrahmen_Alt.Dict_SSL.ContainsKey(SSL_ALT))
                                    {
                                        bu.BUCHSTEUERSL = kontenrahmen_Alt.Dict_SSL[SSL_ALT].ToString();
                                        if (bu.BUCHSTEUERSL.Equals("3"))
                                            bu.GEGENKONTO = sklKonto19prozent.ToString();
                                        else if (bu.BUCHSTEUERSL.Equals("2"))
                                            bu.GEGENKONTO = sklKonto7prozent.ToString();
                                        else if (bu.BUCHSTEUERSL.Equals("1"))
                                            bu.GEGENKONTO = sklKontofrei.ToString();
                                        else
                                        {
                                            //sonstige                                            
                                            bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            bu.BUCHUNGSSL = "4";
                                        }
                                    }
                                    else
                                    {
                                        //sonstige                                        
                                        bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        bu.BUCHUNGSSL = "4";
                                        if (!kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(SSL))
                                            kontenrahmen_Alt.Dict_SSL_Fehlende.Add(SSL, "");
                                    }
                                }
                                else
                                {
                                    //sonstige
                                    bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    bu.BUCHUNGSSL = "4";
                                    if (!kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(SSL))
                                        kontenrahmen_Alt.Dict_SSL_Fehlende.Add(SSL, "");
                                }
                            }
                            // Only rows whose key was collected by BelegeErmitteln are posted, and
                            // several rows with one key each become a posting. The text joins
                            // Z_NR, BON_ID, this row's VAT amount in N2 format of the current
                            // culture and the operator from the receipt; VAT 1.99 shows as 1,99
                            // under a German culture.
                            bu.SortNumber = keyKonto + "_" + bu.BELEGNR + "_" + bu.BUCHUNGSTEXT;
                            if (DictBelege.ContainsKey(bu.SortNumber))
                            {
                                bu.BUCHUNGSTEXT = "Z_Nr: " + bu.BUCHUNGSTEXT + " - BonId: " + bu.BELEGNR +
                                    " - UstBetragBon: " + BetragUst.ToString("N2") + " - BedienerName: " + DictBelege[bu.SortNumber].BU_FREIESFELD1;
                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Same error handling as in BelegeErmitteln: OK skips the row, and any
                            // other answer stops the method, so no later row is read.
                            if (bu.ErrorResult(ex, buchungszaehler).ToString() == "OK")
                                continue;
                            else
                                return;
                        }
                    }
                    Zeilen.Clear();
                }
                else
                    MessageBox.Show("Kein Kassenstamm gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            else
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.", "Kontenrahmen", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Adds the card account and turns rows of payment.csv into postings between the register's
        /// transit account and that account. Only Skr_Neu 3 or 4 is handled. There is no receipt
        /// check and no filter on the payment type, so every row with a known register and a
        /// nonzero amount is posted.
        /// </summary>
        private void Kartenumsaetze(string pathKassenstamm, string pathPayment, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            //bluepos
            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {
                var Zeilen = Faktoren.PrepareData(pathPayment, new string[] { ";" }, encoding);
                long Multi = 1;
                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(4))
                    Multi = 1;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(5))
                    Multi = 10;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(6))
                    Multi = 100;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(7))
                    Multi = 1000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(8))
                    Multi = 10000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(9))
                    Multi = 100000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(10))
                    Multi = 1000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(11))
                    Multi = 10000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(12))
                    Multi = 100000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(13))
                    Multi = 1000000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(14))
                    Multi = 10000000000;
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals(15))
                    Multi = 100000000000;
                //Kartenumsatz
                long sklKontoKartenumsatz = 1365 * Multi;
                //SKR04
                if (faktoren.Skr_Neu.Equals("4"))
                    sklKontoKartenumsatz = 1465 * Multi;

                // The base is 1365 for chart 3 and 1465 for chart 4, scaled by Multi as in
                // Buchungssaetze; with account length 6 this gives 136500 or 146500.
                Sachkonto sk = new();
                sk = new();
                sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                sk.AltKonto = sklKontoKartenumsatz.ToString();
                sk.KONTO = sk.AltKonto;
                sk.KURZBEZ = "Kartenumsatz";
                sk.BEZEICHNUNG = sk.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                //Kassenstamm?
                if (Zeilen.Count > 0)
                {
                    // Sorting again puts the new card account in order among the accounts created
                    // earlier.
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
                    //Kartenumsätze
                    Zeilen = Faktoren.PrepareData(pathPayment, new string[] { ";" }, encoding);
                    var buchungszaehler = 0;
                    foreach (var items in Zeilen.Skip(1))
                    {
                        Buchung bu = new();
                        Unterkonto uk = new();
                        string keyKonto;
                        buchungszaehler++;
                        //durch verschiedene Kontenrahmen wird evtl. skippen nicht funktionieren (try)                        
                        try
                        {
                            //Mandanten-ID
                            bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                            int value;
                            // Register lookup, normalisation, skip check and mapping to the new
                            // chart work as in Buchungssaetze. Dict_Kassen_Konten must already
                            // hold the registers; otherwise every row is skipped.
                            if (Dict_KartenUmsatz.TryGetValue("Z_KASSE_ID", out value))
                            {
                                keyKonto = items[value].Replace("\"", "");
                                if (Dict_Kassen_Konten.TryGetValue(keyKonto, out long Import))
                                    bu.AltKonto = Dict_Kassen_Konten[keyKonto].ToString();
                                if (string.IsNullOrEmpty(bu.AltKonto))
                                    continue;
                                if (double.TryParse(bu.AltKonto, out double DResult))
                                    bu.AltKonto = DResult.ToString();
                                bool skip = false;
                                //Pruefung auf Skippung eines Kontos hinter dem Beginn der Zahlen (in der Regel beim SKR03) => z.B. 1115
                                if (double.TryParse(bu.AltKonto, out double result))
                                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                                else
                                    //Alle nicht auf Zahlen begrenzten Konten werden überprüft
                                    skip = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                                if (skip)
                                    continue;
                                bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                                if (bu.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                    continue;
                                }
                            }
                            else
                                continue;
                            //Datum
                            if (Dict_KartenUmsatz.TryGetValue("Z_ERSTELLUNG", out value))
                            {
                                // Same date handling as in Buchungssaetze, again reading column 1
                                // once Z_ERSTELLUNG is mapped.
                                var datetimestamp = items[1].Split(new[] { 'T' })[0].Split(new[] { '-' });
                                if (datetimestamp.Length == 3)
                                {
                                    var year = datetimestamp[0];
                                    var month = datetimestamp[1];
                                    var day = datetimestamp[2];
                                    if (DateTime.TryParse(day + "." + month + "." + year, out DateTime DTP))
                                    {
                                        bu.BELEGDATUM = day + "." + month + "." + year;
                                        bu.BUCHUNGSDATUMTAG = "01." + month + "." + year;
                                        bu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, bu.BUCHUNGSDATUMTAG);
                                        bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                        bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                    }
                                }
                            }
                            //Betrag
                            if (Dict_KartenUmsatz.TryGetValue("Z_ZAHLART_BETRAG", out value))
                                bu.BETRAG = Math.Round(Convert.ToDouble(items[value].Replace("\"", ""), ci), 2) * -1;
                            // The amount was negated, so 25,00 in the file becomes a posting of
                            // -25; rows with zero are dropped.
                            if (bu.BETRAG == 0) continue;
                            //Belegnr.
                            if (Dict_KartenUmsatz.TryGetValue("ZAHLART_NAME", out value))
                                bu.BELEGNR = (items[value].Replace("\"", ""));
                            //Buchungstext
                            if (Dict_KartenUmsatz.TryGetValue("Z_NR", out value))
                                bu.BUCHUNGSTEXT = (items[value].Replace("\"", "")).Replace(";", "-");
                            // Every accepted row posts against the card account.
                            bu.GEGENKONTO = sklKontoKartenumsatz.ToString();
                            thirdPartyProvidersImport.ListeBuchung.Add(bu);
                        }
                        catch (Exception ex)
                        {
                            // Same per-row error handling as in the other readers: OK skips the
                            // row, and any other answer ends the method.
                            if (bu.ErrorResult(ex, buchungszaehler).ToString() == "OK")
                                continue;
                            else
                                return;
                        }
                    }
                    Zeilen.Clear();
                }
                else
                    MessageBox.Show("Kein Kassenstamm gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            else
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.", "Kontenrahmen", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

    }
}
