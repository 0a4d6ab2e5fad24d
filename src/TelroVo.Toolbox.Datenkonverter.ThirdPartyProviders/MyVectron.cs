/*
 * Turns a cash register export, made of semicolon-separated CSV files plus an index.xml, into
 * client master data, general ledger accounts and bookings. MandantenstammAusWirtschaftsjahr reads
 * the single cashpointclosing.csv to get the company data and the business year span.
 * DatenEinlesen then finds the data files and builds column-name-to-position maps from index.xml.
 * It next collects the filtered receipts, books the VAT rows and books the card payments. These
 * steps share state through instance dictionaries: the receipt keys from BelegeErmitteln decide
 * which VAT rows are booked, and Kartenumsaetze can only book to the register transit accounts
 * that Buchungssaetze creates, so the call order must be kept. All results go into the lists of
 * the ThirdPartyProvidersImport that is passed in.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using System.Text;
using System.Xml;
using System.Globalization;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The dictionaries below are rebuilt by DatenEinlesen and its helpers on each import, not
    /// carried from one run to the next. Only Automatically, Buchungskreisverwaltung,
    /// cbx_Aufbereitung_Enabled and encoding can be set by callers. Every other interface member
    /// returns a fixed answer.
    /// </summary>
    class MyVectron : IThirdPartyProvider
    {
        /// <summary>
        /// Alt MyVectron, Neu Duratec.
        /// Keine Buchungsskenn und Konto wird nach der Bedeutung ermittelt.
        /// </summary>

        #region Private

        Dictionary<string, Buchung> DictBelege { get; set; }
        /// <summary>
        /// Maps the column names of transactions.csv, as listed in index.xml, to their zero-based
        /// position in a parsed row. DatenfelderErmitteln fills it and only BelegeErmitteln reads
        /// it. DictBelege above is keyed register_receipt_closing, and Buchungssaetze uses it to
        /// look up a receipt and its operator name.
        /// </summary>
        Dictionary<string, int> DictTransactions { get; set; }

        /// <summary>
        /// Maps a register id from transactions_vat.csv to the transit account number generated for
        /// it. Buchungssaetze creates it and Kartenumsaetze reuses it, so a register that never
        /// appears in the VAT file gets no card bookings.
        /// </summary>
        Dictionary<string, long> Dict_Kassen_Konten { get; set; }
        /// <summary>
        /// Maps the column names of payment.csv to their positions, built the same way as the other
        /// maps from index.xml.
        /// </summary>
        Dictionary<string, int> Dict_KartenUmsatz { get; set; }

        #endregion

        #region Interface

        /// <summary>
        /// These are fixed answers the converter queries. Only bookings, general ledger and
        /// accounts are both enabled and pre-checked, the client option is pre-checked but locked,
        /// tax keys are managed and all prefix options are off with zero values.
        /// </summary>
        public string Aufbereitungsart { get { return "Automatikbuchung"; } }
        public bool Automatically { get; set; } = false;

        public bool cbx_Aufbereitung_Enabled { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung { get { return false; } } // Controlling - Sach- / Sollkonten
        public bool Steuerschluessel_Verwaltung { get { return true; } } // Steuersaetze

        // Zuordnung
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return false; } }
        public bool chk_Debitoren_Checked { get { return false; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return false; } }
        public bool chk_Kreditoren_Checked { get { return false; } }

        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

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
        /// object.ToString is not overridden here, so this yields the namespace-qualified type
        /// name. Callers take the part after the last dot, which gives the bare class name, and
        /// store it as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }
        /// <summary>
        /// Returns true only when the given paths together hold all four marker files. Each name is
        /// lower-cased and matched with Contains, so a prefix before "_index.xml" still matches. A
        /// file named just "index.xml" does not match, because the leading underscore is part of
        /// the pattern.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string T_File = "_transactmedia.csv";
            string IX_File = "_index.xml";
            string NI_File = "_netinfo.csv";
            string CD_File = "_customerdata.csv";

            bool tf = false;
            bool ixf = false;
            bool nif = false;
            bool cdf = false;

            foreach (var f in FremdanbieterInfos)
            {
                var file = new FileInfo(f);
                if (file.Name.ToLower().Contains(T_File))
                {
                    tf = true;
                }
                if (file.Name.ToLower().Contains(IX_File))
                {
                    ixf = true;
                }
                if (file.Name.ToLower().Contains(NI_File))
                {
                    nif = true;
                }
                if (file.Name.ToLower().Contains(CD_File))
                {
                    cdf = true;
                }
            }

            return tf && ixf && nif && cdf;
        }

        /// <summary>
        /// Unterstützte Provider. 
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // Lists the provider names this class answers for; SetControls compares against this
            // list.
            List<string> provider = new List<string>();
            provider.Add("MyVectron");
            provider.Add("Duratec");

            return provider;
        }

        /// <summary>
        /// Returns true when ProviderName exactly matches, case included, one of the names from
        /// EmbeddedProvider, stopping at the first hit. Any other name, null included, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool b = false;

            foreach (string p in EmbeddedProvider())
            {
                if (p == ProviderName)
                {
                    b = true;
                    break;
                }
            }

            return b;
        }

        /// <summary>
        /// Builds one master data record from the closing file and always returns a list with
        /// exactly one item, on success and on every failure path.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListVonMandantenstamm = new List<Mandantenstamm>();

            Mandantenstamm item = new Mandantenstamm();

            // With ErkennungArt "manuell", Analyse checks the folder and sets item.Result. Any
            // other value treats the folder as valid without a check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, item);
            }
            else
            {
                item.Result = true;
            }

            // When the check failed and ErrorResult reports OK, the item is returned at once with
            // an empty client number. With any other answer the code falls through to the saved
            // master data step below and returns the item still marked as failed.
            if (item.Result == false)
            {
                //keine gültige Dateien.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    item.Mandantennummer = string.Empty;

                    ListVonMandantenstamm.Add(item);

                    return ListVonMandantenstamm;
                }
            }
            else
            {
                string[] fibu;
                StringReader sr;
                FileInfo itemFibu;

                List<string> csv_File = new List<string>();
                List<string> csv_Files = new List<string>();
                List<string> FibuDataCSV = new List<string>();

                #region Verarbeiten aller Dateien

                // On Windows the file system matches the search pattern case-insensitively, so
                // capitalised file names are found as well. All subfolders of PathZeitraum are
                // searched.
                csv_File = Directory.EnumerateFiles(PathZeitraum, "cashpointclosing.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // mehr als ein Jahr im Datensatz vorhanden?
                if (csv_File.Count > 1)
                {
                    // Two or more closing files are treated as several years. The item is returned
                    // as failed with an empty client number, after Error_AnzahlJahre_Result is
                    // given the file count and the bare class name.
                    item.Error_AnzahlJahre_Result(csv_File.Count, NameDerKlasse.Split('.').Last()).ToString();

                    csv_File.Clear();
                    item.Mandantennummer = string.Empty;
                    item.Result = false;

                    ListVonMandantenstamm.Add(item);

                    return ListVonMandantenstamm;
                }

                try
                {
                    // The search is the same as above, and at this point it finds at most one
                    // file.
                    csv_Files = Directory.EnumerateFiles(PathZeitraum, "cashpointclosing.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (csv_Files.Count > 0)
                    {
                        itemFibu = new FileInfo(csv_Files[0]);

                        // Skip(1) drops the header row and the first data row supplies the company
                        // fields. An empty file therefore throws here, and the empty catch further
                        // down leaves the address fields unset while Result keeps its earlier
                        // value.
                        FibuDataCSV = File.ReadAllLines(csv_Files[0], encoding).Skip(1).ToList();
                        var srs = FibuDataCSV[0];
                        // The line is first parsed with quoted fields honoured. If TextFieldParser
                        // rejects it, for example with a MalformedLineException for a stray quote,
                        // the same line is parsed again with quotes treated as plain text. That is
                        // why quotes are stripped from every field afterwards.
                        try
                        {
                            sr = new StringReader(srs);
                            using (TextFieldParser readerFibu = new TextFieldParser(sr))
                            {
                                readerFibu.Delimiters = new string[] { ";" };
                                readerFibu.TextFieldType = FieldType.Delimited;
                                readerFibu.HasFieldsEnclosedInQuotes = true;
                                fibu = readerFibu.ReadFields();
                                readerFibu.Dispose();
                                sr.Dispose();
                                sr = null;
                            }
                        }
                        catch (Exception)
                        {
                            sr = new StringReader(srs);
                            using (TextFieldParser readerFibu = new TextFieldParser(sr))
                            {
                                readerFibu.Delimiters = new string[] { ";" };
                                readerFibu.TextFieldType = FieldType.Delimited;
                                readerFibu.HasFieldsEnclosedInQuotes = false;
                                fibu = readerFibu.ReadFields();
                                readerFibu.Dispose();
                                sr.Dispose();
                                sr = null;
                            }
                        }

                        // The closing row has fixed positions: 7 name, 8 street, 9 postcode, 10
                        // city, 11 country, 12 tax number and 13 VAT id. Fewer columns throw and
                        // end the block.
                        item.Name1 = fibu[7].Replace("\"", string.Empty);
                        item.Kurzbezeichnung = item.Name1;

                        item.Strasse = fibu[8].Replace("\"", string.Empty);
                        item.Plz = fibu[9].Replace("\"", string.Empty);
                        item.Ort = fibu[10].Replace("\"", string.Empty);

                        // The three-letter code DEU is shortened to D; any other country code
                        // passes through unchanged.
                        item.EuLand = fibu[11].Replace("\"", string.Empty).Replace("DEU", "D");

                        item.SteuerNummer = fibu[12].Replace("\"", string.Empty);
                        item.UstID = fibu[13].Replace("\"", string.Empty);

                        // Because the search is recursive, this is the folder that actually holds
                        // the closing file, which may be a subfolder of PathZeitraum.
                        item.PathOriginalFibu = itemFibu.DirectoryName;
                        item.Provider = NameDerKlasse.Split('.').Last();

                        item.Result = true;
                    }

                }
                catch (Exception)
                {
                }

                try
                {
                    // Collects one date per closing row, set to the first of its month, to derive
                    // the business year span. Parsing again falls back from quoted to unquoted
                    // fields.
                    List<DateTime> dt = new List<DateTime>();

                    foreach (var srs in FibuDataCSV)
                    {
                        string[] cols;
                        try
                        {
                            sr = new StringReader(srs);
                            using (TextFieldParser readerFibu = new TextFieldParser(sr))
                            {
                                readerFibu.Delimiters = new string[] { ";" };
                                readerFibu.TextFieldType = FieldType.Delimited;
                                readerFibu.HasFieldsEnclosedInQuotes = true;
                                cols = readerFibu.ReadFields();
                                readerFibu.Dispose();
                                sr.Dispose();
                                sr = null;
                            }
                        }
                        catch (Exception)
                        {
                            sr = new StringReader(srs);
                            using (TextFieldParser readerFibu = new TextFieldParser(sr))
                            {
                                readerFibu.Delimiters = new string[] { ";" };
                                readerFibu.TextFieldType = FieldType.Delimited;
                                readerFibu.HasFieldsEnclosedInQuotes = false;
                                cols = readerFibu.ReadFields();
                                readerFibu.Dispose();
                                sr.Dispose();
                                sr = null;
                            }
                        }

                        // Column 1 holds a timestamp in year-month-day form with a T before the
                        // time. The part before the T is split on dashes, and a row that does not
                        // give exactly three parts is skipped.
                        string[] i = cols[1].Split('T')[0].Split('-');

                        if (i.Length == 3)
                        {
                            string y = i[0];
                            string m = i[1];
                            string d = i[2];

                            DateTime datum;
                            // The day is forced to 01 so that each closing stands for its month.
                            // The string is parsed with the thread's current culture, and rows
                            // that fail to parse are ignored.
                            if (DateTime.TryParse("01" + "." + m + "." + y, out datum))
                            {
                                dt.Add(datum);
                            }
                        }
                    }

                    if (dt.Count > 0)
                    {
                        // Example: closings spanning months 3 through 11 of one year set Jahr to
                        // that year and WjBeginn to the first of month 3 in short date form.
                        // WjEnde becomes "30.11." plus that year, because DaysInMonth supplies the
                        // last day of the latest month. A span across two years takes Jahr from
                        // the earliest month.
                        item.Jahr = Convert.ToString(dt.Min().Year);

                        item.WjBeginn = Convert.ToString(dt.Min().ToShortDateString());
                        item.WjEndeMonat = Convert.ToString(dt.Max().Month);
                        item.WjEndeJahr = Convert.ToString(dt.Max().Year);
                        item.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(item.WjEndeJahr), Convert.ToInt32(item.WjEndeMonat)).ToString();

                        item.WjEnde = item.WjEndeTag + "." + item.WjEndeMonat + "." + item.WjEndeJahr;
                    }
                }
                catch (Exception)
                {
                }

                csv_Files.Clear();
                FibuDataCSV.Clear();
                #endregion
            }

            #region Mandantenstamm gespeichert
            List<string> csvs_Files = new List<string>();

            // Every path that reaches this point runs it, including a failed manual check whose
            // ErrorResult was not OK. A dtb_mandant2.csv found anywhere below PathZeitraum is
            // handed, together with the item, to MandantenstammGespeichert.
            csvs_Files = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (csvs_Files.Count > 0)
            {
                item.MandantenstammGespeichert(item, csvs_Files);
            }
            #endregion

            ListVonMandantenstamm.Add(item);

            return ListVonMandantenstamm;
        }

        /// <summary>
        /// This is the import entry point. It finds the four data files, loads the tax keys and
        /// builds the column maps, then runs receipts, VAT bookings and card payments in that
        /// order. Each of those three steps runs only if its file was found.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            
            string pathBelege = string.Empty;
            string buchungssaetze = string.Empty;
            string pathKassenstamm = string.Empty;
            string pathPayment = string.Empty;

            // Reset on every import; Buchungssaetze fills it and Kartenumsaetze reads it.
            Dict_Kassen_Konten = new Dictionary<string, long>();
            DictBelege = new Dictionary<string, Buchung>();

            // File names are compared lower-cased and must match exactly, so prefixed exports are
            // not picked up here. If the same name occurs in several folders, the last one
            // enumerated wins. With Chk_Buchungen off no path is set, and nothing below books
            // anything.
            foreach (string f in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                file = new FileInfo(f);

                string filename = file.Name.ToLower();

                //TransactionVAT Buchungen
                if (filename.Equals("transactions_vat.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungssaetze = file.FullName;
                    }
                }

                else if (filename.Equals("transactions.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBelege = file.FullName;
                    }
                }

                //KassenStamm
                else if (filename.Equals("cashregister.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathKassenstamm = file.FullName;
                    }
                }

                else if (filename.Equals("payment.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathPayment = file.FullName;
                    }
                }
            }

            // Runs before the bookings because Buchungssaetze later reads
            // kontenrahmen_Alt.Dict_SSL and Dict_SSL_Fehlende.
            kontenrahmen_Alt.Get_SSL(faktoren);

            // Must run before the three readers below, because it recreates and fills the column
            // maps they use to index rows.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathBelege))
            {
                BelegeErmitteln(pathBelege, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Buchungssaetze checks each VAT row against DictBelege, so it relies on the receipt
            // pass above having run first.
            if (!string.IsNullOrEmpty(buchungssaetze))
            {
                Buchungssaetze(pathKassenstamm, buchungssaetze, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Card payments come last because each row is booked to a register account created by
            // Buchungssaetze. Without a VAT file, Dict_Kassen_Konten stays empty and every payment
            // row is skipped.
            if (!string.IsNullOrEmpty(pathPayment))
            {
                Kartenumsaetze(pathKassenstamm, pathPayment, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads index.xml, which describes each exported table, and turns the ordered field lists
        /// of four tables into name-to-position maps. Rows can then be addressed by column name
        /// instead of a fixed index.
        /// </summary>
        void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            DictTransactions = new Dictionary<string, int>();

            Dict_KartenUmsatz = new Dictionary<string, int>();

            List<string> index = new List<string>();

            // Only the first index.xml found in any subfolder is used.
            index = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            if (index.Count > 0)
            {
                DirectoryInfo dir = new DirectoryInfo(index.First());
                DirectoryInfo dirUebergeordnet = dir.Parent;

                if (File.Exists(Path.Combine(index[0])))
                {
                    XmlDocument xmlDocument = new XmlDocument();
                    // With XmlResolver set to null, Load does not fetch external DTDs or entities
                    // that the document refers to.
                    xmlDocument.XmlResolver = null;

                    try
                    {
                        xmlDocument.Load(Path.Combine(index[0]));

                        // Each Table element carries a URL naming its CSV file and a
                        // VariableLength element whose children list the columns in file order.
                        foreach (XmlNode item in xmlDocument.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL is matched with Contains on its lower-cased text, so a path
                            // or prefix in front of the file name still matches.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("cashregister.csv"))
                            {
                                XmlNode node = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    // s is the running column index. A child without a Name
                                    // element is skipped without advancing s, and a repeated name
                                    // keeps its first index while s still advances. Example:
                                    // columns A, B, A, C map to A 0, B 1, C 3.
                                    var s = 0;
                                    foreach (XmlNode item2 in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, s);
                                        }
                                        s += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    // An error while reading this table's columns abandons the
                                    // table and moves on to the next Table element, so the checks
                                    // for the other file names are not run for it.
                                    continue;
                                }
                            }

                            // The lower-cased "transactions_vat.csv" does not contain
                            // "transactions.csv" because of the inserted part. The VAT table and
                            // the receipt table below therefore fill separate maps.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("transactions_vat.csv"))
                            {
                                XmlNode node = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    var s = 0;
                                    foreach (XmlNode item2 in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, s);
                                        }
                                        s += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Fills DictTransactions, which only BelegeErmitteln reads.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("transactions.csv"))
                            {
                                XmlNode node = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    var s = 0;
                                    foreach (XmlNode item2 in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!DictTransactions.ContainsKey(datenfeld.Feld))
                                        {
                                            DictTransactions.Add(datenfeld.Feld, s);
                                        }
                                        s += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Fills Dict_KartenUmsatz for Kartenumsaetze.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("payment.csv"))
                            {
                                XmlNode node = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    var s = 0;
                                    foreach (XmlNode item2 in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item2.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!Dict_KartenUmsatz.ContainsKey(datenfeld.Feld))
                                        {
                                            Dict_KartenUmsatz.Add(datenfeld.Feld, s);
                                        }
                                        s += 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Any failure while loading or walking the document ends up here, and the
                        // maps keep whatever was added before it.
                        MessageBox.Show(e.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }

                index.Clear();
            }
        }

        /// <summary>
        /// Reads transactions.csv and keeps one entry per receipt in DictBelege, keyed by register
        /// id, receipt id and closing number. Each entry holds the receipt's operator name for
        /// later booking texts. Only Beleg rows with a non-zero gross amount are kept, and
        /// opening-balance rows are dropped.
        /// </summary>
        void BelegeErmitteln(string pathBelege, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            DictBelege = new Dictionary<string, Buchung>();
            var culture_de = CultureInfo.CreateSpecificCulture("de-DE");

            // PrepareData splits the file into rows of fields; the first row is the header and is
            // skipped below.
            List<string[]> b = Faktoren.PrepareData(pathBelege, new string[] { ";" }, encoding);

            // i is the 1-based data row number passed to ErrorResult for its message.
            int i = 0;

            foreach (string[] lines in b.Skip(1))
            {
                Buchung buchung = new Buchung();

                string s = string.Empty;
                string cost_OfSale = string.Empty;
                string nBr = string.Empty;

                i += 1;
                try
                {
                    //mandant
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //bon_name == Anfangsbestand wird übersprungen
                    if (DictTransactions.TryGetValue("BON_NAME", out int DictTransactionsValue))
                    {
                        // Each filter applies only when index.xml listed its column, so a missing
                        // BON_NAME or BON_TYP column lets every row through. Quotes are removed
                        // and the text is lower-cased before comparing.
                        if (lines[DictTransactionsValue].Replace("\"", "").ToLower().Equals("anfangsbestand"))
                        {
                            continue;
                        }
                    }

                    //nur bon_typ Beleg
                    if (DictTransactions.TryGetValue("BON_TYP", out DictTransactionsValue))
                    {
                        if (!lines[DictTransactionsValue].Replace("\"", "").ToLower().Equals("beleg"))
                        {
                            continue;
                        }
                    }

                    //kasse
                    if (DictTransactions.TryGetValue("Z_KASSE_ID", out DictTransactionsValue))
                    {
                        // s stays empty when Z_KASSE_ID is not listed, and the key below then
                        // starts with an underscore.
                        s = lines[DictTransactionsValue].Replace("\"", "");
                    }

                    //nr :belegnr
                    if (DictTransactions.TryGetValue("BON_ID", out DictTransactionsValue))
                    {
                        buchung.BELEGNR = lines[DictTransactionsValue].Replace("\"", "");
                    }

                    //nBr costOfSale :buchungstext
                    if (DictTransactions.TryGetValue("Z_NR", out DictTransactionsValue))
                    {
                        buchung.BUCHUNGSTEXT = lines[DictTransactionsValue].Replace("\"", "").Replace(";", "-");
                    }

                    //bedienerName costOfSale :freiesFeld1
                    if (DictTransactions.TryGetValue("BEDIENER_NAME", out DictTransactionsValue))
                    {
                        buchung.BU_FREIESFELD1 = lines[DictTransactionsValue].Replace("\"", "").Replace(";", "-");
                    }

                    //betrag
                    if (DictTransactions.TryGetValue("UMS_BRUTTO", out DictTransactionsValue))
                    {
                        // Amounts use the German number format, so "12,50" becomes 12.5, rounded
                        // to two places. A malformed amount throws into the catch below.
                        buchung.BETRAG = Math.Round(Convert.ToDouble(lines[DictTransactionsValue].Replace("\"", ""), culture_de), 2);
                    }

                    //kein Betrag - kein Satz.
                    if (buchung.BETRAG == 0)
                    {
                        // A missing UMS_BRUTTO column also leaves the amount at 0, so every row is
                        // dropped here.
                        continue;
                    }

                    //eindeutige ID..
                    buchung.SortNumber = s + "_" + buchung.BELEGNR + "_" + buchung.BUCHUNGSTEXT;

                    // On a duplicate key the first row wins and later ones are dropped without
                    // notice.
                    if (!DictBelege.ContainsKey(buchung.SortNumber))
                    {
                        DictBelege.Add(buchung.SortNumber, buchung);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failing row. OK skips the row; any other answer
                    // ends the pass and leaves DictBelege with the rows read so far.
                    if (buchung.ErrorResult(ex, i).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            b.Clear();
        }

        /// <summary>
        /// Books transactions_vat.csv. It first creates revenue accounts for the standard, reduced
        /// and non-taxable rates plus one transit account per register. It then books every VAT row
        /// of a known receipt from the register account against the revenue account chosen by the
        /// row's tax key. Only target charts 3 and 4 are handled.
        /// </summary>
        void Buchungssaetze(string pathKassenstamm, string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var culture_de = CultureInfo.CreateSpecificCulture("de-DE");

            #region neu fuer DoubleEntry

            //Wir arbeiten hier mit DoubleEntry
            // Zahlungsweg Gegenkonto neuanlegen

            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {

                // This first read feeds only the register pass below.
                List<string[]> buchungen = Faktoren.PrepareData(pathBuchungen, new string[] { ";" }, encoding);
                int c = 0;

                //Basis
                long Skr0x04 = 1;
                //Länge neues
                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)4))
                {
                    Skr0x04 = 1;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)5))
                {
                    Skr0x04 = 10;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)6))
                {
                    Skr0x04 = 100;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)7))
                {
                    Skr0x04 = 1000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)8))
                {
                    Skr0x04 = 10000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)9))
                {
                    Skr0x04 = 100000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)10))
                {
                    Skr0x04 = 1000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)11))
                {
                    Skr0x04 = 10000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)12))
                {
                    Skr0x04 = 100000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)13))
                {
                    Skr0x04 = 1000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)14))
                {
                    Skr0x04 = 10000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)15))
                {
                    Skr0x04 = 100000000000;
                }

                //verrechnung konto
                long verrechnungsKonto = 1360 * Skr0x04;


                //19 %
                long kzKonto19_von = 8400 * Skr0x04;
                //ermäßigt
                long kzKonto7_von = 8300 * Skr0x04;
                //nicht steuerbar
                long kzKonto0_von = 8000 * Skr0x04;

                // Chart 4 uses other base numbers for the same roles: 1460 for transit, and 4400,
                // 4300 and 4000 for revenue. All are scaled by the same factor.
                if (faktoren.Skr_Neu.Equals("4"))
                {
                    verrechnungsKonto = 1460 * Skr0x04;

                    //19 %
                    kzKonto19_von = 4400 * Skr0x04;
                    //ermäßigt
                    kzKonto7_von = 4300 * Skr0x04;
                    //nicht steuerbar
                    kzKonto0_von = 4000 * Skr0x04;
                }

                Sachkonto sachkonto = new Sachkonto();

                sachkonto = new Sachkonto();
                // Each revenue account uses its number as both old and new account, so it maps
                // onto itself. Its date is the business year start.
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = kzKonto7_von.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Ermaessigt ";
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                sachkonto = new Sachkonto();
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = kzKonto19_von.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Regelsatz ";
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                sachkonto = new Sachkonto();
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = kzKonto0_von.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Umsatz_Frei ";
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                if (buchungen.Count > 0)
                {
                    // This first pass takes the first column of each row, exactly as written, as
                    // the register id. Each new register gets the next transit account, numbered
                    // from 0 in its description.
                    foreach (string[] lines in buchungen.Skip(1))
                    {
                        //key // Kasse
                        string kasse = lines[0];

                        if (!Dict_Kassen_Konten.ContainsKey(kasse))
                        {
                            sachkonto = new Sachkonto();

                            // verrechnungsKonto grows by one before each new account after the
                            // first. With four-digit accounts in chart 3, the first register gets
                            // 1360 and the second 1361.
                            verrechnungsKonto += c > 0 ? 1 : 0;
                            sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            sachkonto.AltKonto = verrechnungsKonto.ToString();
                            sachkonto.KONTO = verrechnungsKonto.ToString();
                            sachkonto.KURZBEZ = "Geldtransit " + c.ToString();
                            sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                            Dict_Kassen_Konten.Add(kasse, verrechnungsKonto);

                            c += 1;
                        }
                    }

                    buchungen.Clear();

                    //sortieren nach konto von 0 bis 9
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();

                    // The second pass reads the same file again, because the first list was
                    // cleared.
                    List<string[]> buchungsLines = Faktoren.PrepareData(pathBuchungen, new string[] { ";" }, encoding);

                    int a = 0;
                    foreach (string[] lines in buchungsLines.Skip(1))
                    {
                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        string sk = string.Empty;

                        // bon_Ust feeds only the booking text; it stays 0 when BON_UST is not
                        // listed.
                        double bon_Ust = 0;

                        a += 1;
                        try
                        {
                            //mandant
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                            //kasse
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_KASSE_ID", out int valueBuchungen))
                            {
                                string s = lines[valueBuchungen].Replace("\"", "");

                                sk = s;

                                if (Dict_Kassen_Konten.TryGetValue(s, out long valueDict_KassenKonten))
                                {
                                    buchung.AltKonto = Dict_Kassen_Konten[s].ToString();
                                }

                                if (string.IsNullOrEmpty(buchung.AltKonto))
                                {
                                    continue;
                                }

                                if (double.TryParse(buchung.AltKonto, out double alt_KassenKonto))
                                {
                                    buchung.AltKonto = alt_KassenKonto.ToString();
                                }

                                bool skipKonto = false;

                                // SkipKonto_Check on kontenrahmen_Alt may exclude the account, and
                                // excluded rows are dropped without any hint.
                                if (double.TryParse(buchung.AltKonto, out double altKonto))
                                {
                                    skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }

                                if (skipKonto)
                                {
                                    continue;
                                }

                                // konto als long zurück in buchung.KONTO
                                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                if (buchung.Abgelehnt)
                                {
                                    // Liste für die Anzeige im Hinweisdialog
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }
                            }
                            else
                            {
                                continue;
                            }

                            //datum
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_ERSTELLUNG", out valueBuchungen))
                            {
                                string[] sdatum = lines[1].Split('T')[0].Split('-');
                                if (sdatum.Length == 3)
                                {
                                    string y = sdatum[0];
                                    string m = sdatum[1];
                                    string d = sdatum[2];

                                    DateTime datum;
                                    if (DateTime.TryParse(d + "." + m + "." + y, out datum))
                                    {
                                        buchung.BELEGDATUM = d + "." + m + "." + y;
                                        buchung.BUCHUNGSDATUMTAG = "01" + "." + m + "." + y;

                                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    }
                                }
                            }

                            //betrag
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_BRUTTO", out valueBuchungen))
                            {
                                // BON_BRUTTO is the gross receipt total in the German number
                                // format; a zero total is not booked.
                                buchung.BETRAG = Math.Round(Convert.ToDouble(lines[valueBuchungen].Replace("\"", ""), culture_de), 2);
                            }

                            //kein Betrag - kein Satz.
                            if (buchung.BETRAG == 0)
                            {
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_UST", out valueBuchungen))
                            {
                                bon_Ust = Math.Round(Convert.ToDouble(lines[valueBuchungen].Replace("\"", ""), culture_de), 2);
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BON_ID", out valueBuchungen))
                            {
                                buchung.BELEGNR = lines[valueBuchungen].Replace("\"", "");
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Z_NR", out valueBuchungen))
                            {
                                buchung.BUCHUNGSTEXT = lines[valueBuchungen].Replace("\"", "").Replace(";", "-");
                            }

                            // The tax key is parsed as a number and looked up in
                            // kontenrahmen_Alt.Dict_SSL. Target key 3 books against the
                            // standard-rate revenue account, 2 against the reduced-rate one and 1
                            // against the non-taxable one.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SCHLUESSEL", out valueBuchungen))
                            {
                                string ssl = lines[valueBuchungen].Replace("\"", "");

                                //keine Umsatzsteuer im Datensatz.
                                if (double.TryParse(ssl, out double d))
                                {
                                    double alt_SSL = d;

                                    if (kontenrahmen_Alt.Dict_SSL.ContainsKey(alt_SSL))
                                    {
                                        buchung.BUCHSTEUERSL = kontenrahmen_Alt.Dict_SSL[alt_SSL].ToString();

                                        if (buchung.BUCHSTEUERSL.Equals("3"))
                                        {
                                            buchung.GEGENKONTO = kzKonto19_von.ToString();
                                        }
                                        else if (buchung.BUCHSTEUERSL.Equals("2"))
                                        {
                                            buchung.GEGENKONTO = kzKonto7_von.ToString();
                                        }
                                        else if(buchung.BUCHSTEUERSL.Equals("1"))
                                        {
                                            buchung.GEGENKONTO = kzKonto0_von.ToString();
                                        }
                                        else
                                        {
                                            // Any other target key, an unknown source key or a
                                            // non-numeric one books against the clearing account
                                            // from Neu_Skr_VerrechnungsKonto with BUCHUNGSSL 4.
                                            // Unknown and non-numeric keys are also recorded once
                                            // in Dict_SSL_Fehlende under their text.
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BUCHUNGSSL = "4";
                                        }
                                    }
                                    else
                                    {
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        buchung.BUCHUNGSSL = "4";
                                        if (!kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(ssl))
                                        {
                                            kontenrahmen_Alt.Dict_SSL_Fehlende.Add(ssl, string.Empty);
                                        }
                                    }
                                }
                                else
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                    buchung.BUCHUNGSSL = "4";
                                    if (!kontenrahmen_Alt.Dict_SSL_Fehlende.ContainsKey(ssl))
                                    {
                                        kontenrahmen_Alt.Dict_SSL_Fehlende.Add(ssl, string.Empty);
                                    }
                                }
                            }

                            // Uses the same key layout as BelegeErmitteln. Only VAT rows whose
                            // receipt survived the filters there are booked, so opening-balance
                            // rows, other receipt types and zero receipts drop out here too.
                            buchung.SortNumber = sk + "_" + buchung.BELEGNR + "_" + buchung.BUCHUNGSTEXT;

                            if (DictBelege.ContainsKey(buchung.SortNumber))
                            {
                                // Example: closing 17, receipt 4711, tax 1.90 and operator X give
                                // "Z_Nr: 17 - BonId: 4711 - UstBetragBon: 1,90 - BedienerName: X"
                                // under a German culture. The tax amount is formatted with two
                                // decimals in the current culture.
                                buchung.BUCHUNGSTEXT = "Z_Nr: " + buchung.BUCHUNGSTEXT + " - BonId: " + buchung.BELEGNR + " - UstBetragBon: " + bon_Ust.ToString("N2") + " - BedienerName: " + DictBelege[buchung.SortNumber].BU_FREIESFELD1;

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }                            
                        }
                        catch (Exception ex)
                        {
                            // ErrorResult decides for each failing row. OK skips the row; any
                            // other answer stops the whole pass, and the bookings added so far
                            // remain in ListeBuchung.
                            if (buchung.ErrorResult(ex, a).ToString() == "OK")
                            {
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    buchungsLines.Clear();
                }
                else
                {
                    // Shown when the parsed VAT file has no rows at all, in which case nothing is
                    // booked.
                    MessageBox.Show("Kein Kassenstamm gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            else
            {
                // For any other chart, no account is created and nothing is booked.
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.", "Kontenrahmen", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }

            #endregion
        }

        /// <summary>
        /// Books payment.csv. It creates one card transit account and books every payment row of a
        /// known register from the register's transit account against it, with the amount negated.
        /// It uses the same chart restriction and account scaling as Buchungssaetze.
        /// </summary>
        void Kartenumsaetze(string pathKassenstamm, string pathPayment, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var culture_de = CultureInfo.CreateSpecificCulture("de-DE");

            #region neu fuer DoubleEntry

            //Wir arbeiten hier mit DoubleEntry
            // Zahlungsweg Gegenkonto neuanlegen

            if (faktoren.Skr_Neu.Equals("3") || faktoren.Skr_Neu.Equals("4"))
            {

                // This first read only decides whether any rows exist; the second read below is
                // the one that is iterated.
                List<string[]> pay = Faktoren.PrepareData(pathPayment, new string[] { ";" }, encoding);

                //Basis
                long Skr0x04 = 1;
                //Länge neues
                if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)4))
                {
                    Skr0x04 = 1;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)5))
                {
                    Skr0x04 = 10;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)6))
                {
                    Skr0x04 = 100;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)7))
                {
                    Skr0x04 = 1000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)8))
                {
                    Skr0x04 = 10000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)9))
                {
                    Skr0x04 = 100000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)10))
                {
                    Skr0x04 = 1000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)11))
                {
                    Skr0x04 = 10000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)12))
                {
                    Skr0x04 = 100000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)13))
                {
                    Skr0x04 = 1000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)14))
                {
                    Skr0x04 = 10000000000;
                }
                else if (faktoren.Neu_Skr_Laenge_Sachkonten.Equals((long)15))
                {
                    Skr0x04 = 100000000000;
                }

                //verrechnung konto
                long verrechnungsKonto = 1365 * Skr0x04;


                // The card account uses base 1365 in chart 3 and 1465 in chart 4, scaled like the
                // transit accounts. With six digits, 1365 becomes 136500.
                if (faktoren.Skr_Neu.Equals("4"))
                {
                    verrechnungsKonto = 1465 * Skr0x04;
                }

                Sachkonto sachkonto = new Sachkonto();

                sachkonto = new Sachkonto();
                // A single card account is added on each call; its number is also its old number.
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                sachkonto.AltKonto = verrechnungsKonto.ToString();
                sachkonto.KONTO = sachkonto.AltKonto;
                sachkonto.KURZBEZ = "Kartenumsatz";
                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                // When payment.csv has no rows, the account list is left unsorted and only the
                // message below is shown.
                if (pay.Count > 0)
                {
                    //sortieren nach konto von 0 bis 9
                    thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();

                    #region Umsaetze_rein

                    List<string[]> buchungsLines = Faktoren.PrepareData(pathPayment, new string[] { ";" }, encoding);

                    int a = 0;
                    foreach (string[] lines in buchungsLines.Skip(1))
                    {
                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        string sk = string.Empty;

                        a += 1;
                        try
                        {
                            //mandant
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                            //kasse
                            if (Dict_KartenUmsatz.TryGetValue("Z_KASSE_ID", out int valueBuchungen))
                            {
                                string s = lines[valueBuchungen].Replace("\"", "");

                                if (Dict_Kassen_Konten.TryGetValue(s, out long valueDict_KassenKonten))
                                {
                                    buchung.AltKonto = Dict_Kassen_Konten[s].ToString();
                                }

                                if (string.IsNullOrEmpty(buchung.AltKonto))
                                {
                                    continue;
                                }

                                if (double.TryParse(buchung.AltKonto, out double alt_KassenKonto))
                                {
                                    buchung.AltKonto = alt_KassenKonto.ToString();
                                }

                                bool skipKonto = false;

                                if (double.TryParse(buchung.AltKonto, out double altKonto))
                                {
                                    skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }

                                if (skipKonto)
                                {
                                    continue;
                                }

                                // konto als long zurück in buchung.KONTO
                                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                if (buchung.Abgelehnt)
                                {
                                    // Liste für die Anzeige im Hinweisdialog
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }
                            }
                            else
                            {
                                continue;
                            }

                            //datum
                            if (Dict_KartenUmsatz.TryGetValue("Z_ERSTELLUNG", out valueBuchungen))
                            {
                                // Dates are handled as in Buchungssaetze and are again taken from
                                // the second column.
                                string[] sdatum = lines[1].Split('T')[0].Split('-');
                                if (sdatum.Length == 3)
                                {
                                    string y = sdatum[0];
                                    string m = sdatum[1];
                                    string d = sdatum[2];

                                    DateTime datum;
                                    if (DateTime.TryParse(d + "." + m + "." + y, out datum))
                                    {
                                        buchung.BELEGDATUM = d + "." + m + "." + y;
                                        buchung.BUCHUNGSDATUMTAG = "01" + "." + m + "." + y;

                                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    }
                                }
                            }

                            //betrag  .. negativ die Zahlung, anstatt positiv. 
                            if (Dict_KartenUmsatz.TryGetValue("Z_ZAHLART_BETRAG", out valueBuchungen))
                            {
                                // Example: "12,50" becomes -12.5, so the sign is the reverse of
                                // the booked VAT rows.
                                buchung.BETRAG = (Math.Round(Convert.ToDouble(lines[valueBuchungen].Replace("\"", ""), culture_de), 2) * -1);
                            }

                            //kein Betrag - kein Satz.
                            if (buchung.BETRAG == 0)
                            {
                                continue;
                            }

                            if (Dict_KartenUmsatz.TryGetValue("ZAHLART_NAME", out valueBuchungen))
                            {
                                // The payment type name takes the place of the receipt number.
                                buchung.BELEGNR = lines[valueBuchungen].Replace("\"", "");
                            }

                            if (Dict_KartenUmsatz.TryGetValue("Z_NR", out valueBuchungen))
                            {
                                buchung.BUCHUNGSTEXT = lines[valueBuchungen].Replace("\"", "").Replace(";", "-");
                            }

                            // Every booked payment row, whatever its payment type, goes against
                            // the card transit account, and no tax key is set.
                            buchung.GEGENKONTO = verrechnungsKonto.ToString();

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        catch (Exception ex)
                        {
                            if (buchung.ErrorResult(ex, a).ToString() == "OK")
                            {
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    buchungsLines.Clear();
                    #endregion
                }
                else
                {
                    MessageBox.Show("Kein Kassenstamm gefunden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            else
            {
                MessageBox.Show("Es wird nur der SKR03 oder SKR 04 unterstützt.", "Kontenrahmen", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }

            #endregion
        }
        /// <summary>
        /// Every file read in this class uses this encoding, both for the closing file and in the
        /// PrepareData calls. It is UTF-8 unless the caller sets another one before the calls.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        #endregion
    }
}
