/*
 * Recognises a set of semicolon-separated accounting exports and turns them into client master
 * data, account master lists, postings and balances held on a ThirdPartyProvidersImport.
 * CanConvert decides from the file names alone whether a folder is usable.
 * MandantenstammAusWirtschaftsjahr then derives the client record, fiscal year and chart
 * parameters from the company master, VAT summary and chart-of-accounts files. DatenEinlesen is
 * the import entry point: it finds the chart, journal and trial-balance files under
 * Faktoren.Path_Import and calls Konten, then Buchungen or Buchungen_Saldenliste depending on
 * Faktoren.Aufbereitung_Buchungssatz, and finally Saldenliste. Every reader uses the encoding
 * property, and every posting is booked against a single clearing counter-account.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider plug-in whose fixed property values tell the shared import form which options to
    /// offer and lock. The public methods do the data work and share no instance state except
    /// encoding and the derived NameDerKlasse.
    /// </summary>
    public class BueroEasy : IThirdPartyProvider
    {
        public string Aufbereitungsart
        {
            get
            {
                // Posting preparation mode reported to the caller: journal lines and trial-balance
                // movements are not paired with real counter-accounts but booked against
                // Faktoren.Neu_Skr_VerrechnungsKonto, as Buchungen and Buchungen_Saldenliste do.
                return "Verrechnungskonto";
            }
        }

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Cost accounting administration is not offered for these exports.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Tax-key administration is not offered either, so no tax keys are read or set here.
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Asset accounting is both disabled and unticked; DatenEinlesen reads no asset data.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Postings, debtors, general ledger, creditors, ledger accounts and balance lists are
        /// enabled and preselected. DatenEinlesen still honours the user's Faktoren.Chk_* choices
        /// when deciding which files to read.
        /// </summary>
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

        /// <summary>
        /// The client item is forced on: it is shown checked and cannot be changed.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Open-item lists are off and locked; none of the exports read here is used for them.
        /// </summary>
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

        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// Free fields are supported: Buchungen fills BU_FREIESFELD1 from column 6 of the journal.
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        public bool skipKonten_Standard
        {
            get { return true; }
        }

        /// <summary>
        /// Account number prefixing is fully disabled: both options are unticked and locked and
        /// both prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return false; }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get { return false; }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        /// <summary>
        /// Object.ToString is not overridden in this class, so this yields the full type name
        /// including namespace. Callers in this class take the part after the last dot, the class's
        /// own short name, as the stored provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }


        #region Properties
        /// <summary>
        /// Lets the form enable the preparation-mode selection; true by default and settable from
        /// outside.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Windows code page 1252 is used for every file this class reads, both through
        /// File.ReadAllLines and through Faktoren.PrepareData. Changing it affects the company
        /// master, chart of accounts, journal and trial balance alike.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        #endregion

        /// <summary>
        /// Returns true only when all five exports are present in the given path list. Names are
        /// lower-cased first; the company master and chart of accounts must match exactly
        /// ("Kontenplan.CSV" matches, "Kontenplan_1.csv" does not), while the VAT summary, journal
        /// and trial balance only need to contain their keyword, so "Journal_export.csv" counts.
        /// Duplicate paths are harmless and an empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string csv_Datei = "firmenstamm.csv";
            string csv_Datei_Test_1 = "mehrwertsteuerzusammenfassung";
            string csv_Datei_Test_2 = "journal";
            string kontenplan = "kontenplan.csv";
            string summensaldenliste = "summensaldenliste";

            bool firmenstamm = false;
            bool mehrwertsteuerzusammenfassung = false;
            bool journal = false;
            bool kontenplan_ = false;
            bool saldenliste = false;

            // Each path is tested against every keyword independently, so one file name containing
            // two keywords can set two flags at once.
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(item);

                #region
                if (fi.Name.ToLower().Equals(csv_Datei))
                {
                    firmenstamm = true;
                }
                else { }

                if (fi.Name.ToLower().Contains(csv_Datei_Test_1))
                {
                    mehrwertsteuerzusammenfassung = true;
                }
                else { }

                if (fi.Name.ToLower().Contains(csv_Datei_Test_2))
                {
                    journal = true;
                }
                else { }

                if (fi.Name.ToLower().Equals(kontenplan))
                {
                    kontenplan_ = true;
                }
                else { }

                if (fi.Name.ToLower().Contains(summensaldenliste))
                {
                    saldenliste = true;
                }
                else { }
                #endregion
            }

            return firmenstamm && mehrwertsteuerzusammenfassung && journal && kontenplan_ && saldenliste;
        }

        /// <summary>
        /// Single provider name this class answers to; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list = new List<string>() { "Lexware Buero Easy" };
            return list;
        }

        /// <summary>
        /// Reports whether this provider handles ProviderName by exact, case-sensitive comparison
        /// with the names from EmbeddedProvider; any other name, or null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result =  true;
                    break;
                }
                else { }
            }
            return result;
        }

        /// <summary>
        /// Builds one Mandantenstamm for the folder PathZeitraum and returns it in a one-element
        /// list for the GUI. Order matters: the record is first validated, then filled from the
        /// company master, then given fiscal-year dates from the VAT summary file name, then chart
        /// parameters from the chart of accounts, and finally merged with a saved dtb_mandant2.csv
        /// if one exists. Each filling stage has its own try block, so a failure leaves that
        /// stage's fields unset but lets later stages run.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();

            List<Mandantenstamm> listStamm = new List<Mandantenstamm>();
            FileInfo FI;
            string path;

            List<string> csv_lines = new List<string>();
           
           
            Mandantenstamm stamm = new Mandantenstamm();

            /// Manuelle Zuweisung < nur bei Bedarf nutzen > <<< FremdanbieterCheckManuell(ProviderName);
            /// Wird bei gefundenen Dateien übersprungen und weiter mit Ermittlung aus Exportdateien fortgefahren
            if (ErkennungArt == "manuell")
            {
               // Only in manual mode does an external check decide stamm.Result; in every other
               // mode the record is accepted unconditionally.
               analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, stamm);
            }
            else
            {
                stamm.Result = true;
            }

            // A rejected record returns at once with an empty Mandantennummer when the user
            // answers the error with OK. Any other answer skips all file-based stages and goes
            // straight to the dtb_mandant2.csv step at the end.
            if (stamm.Result == false)
            {
                // sonderfall


                #region
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    stamm.Mandantennummer = string.Empty;
                    listStamm.Add(stamm);
                    return listStamm;
                }
                else { }
                #endregion
            }
            else
            {
                List<string> csvFileCount = new List<string>();
                // More than one company master anywhere below PathZeitraum is treated as an error:
                // Error_AnzahlJahre_Result receives the count and the short provider name, and the
                // record is returned at once with Result false and no client number.
                csvFileCount = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (csvFileCount.Count > 1)
                {
                    var mandanten_Error = stamm.Error_AnzahlJahre_Result(csvFileCount.Count, NameDerKlasse.Split('.').Last()).ToString();
                    csvFileCount.Clear();
                    stamm.Mandantennummer = string.Empty;
                    stamm.Result = false;
                    listStamm.Add(stamm);
                    return listStamm;
                }
                else { }
                
                
                #region
                try
                {
                    // After the count check above, this loop visits at most one file.
                    foreach (var item in Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), SearchOption.AllDirectories))
                    {
                        FI = new FileInfo(item);

                        string name = FI.Name.ToLower();
                        path = FI.FullName;

                        if (name.Contains("firmenstamm.csv"))
                        {
                            csv_lines = File.ReadAllLines(path, encoding: encoding).ToList();

                            for (int i = 0; i < csv_lines.Count; i++)
                            {

                                // An empty line, such as the one that ends the export, is passed over.
                                if (i <= 1 && !string.IsNullOrWhiteSpace(csv_lines[i]))
                                {
                                    // The master file is semicolon-separated with quoted fields;
                                    // every value is taken by column index with its quotes
                                    // removed. Column 0 serves as both short name and first
                                    // address line.
                                    string[] firma = csv_lines[i].Split(';');

                                    // Kurzbezeichnung
                                    stamm.Kurzbezeichnung = firma[0].Replace("\"", string.Empty);
                                    // Anschriftenfeld
                                    stamm.Name1 = firma[0].Replace("\"", string.Empty);

                                    // Column 2 holds the address as one space-separated string:
                                    // the first two tokens form the street, the third the postcode
                                    // and the fourth the town, e.g. "Hauptstr. 5 12345
                                    // Musterstadt" gives "Hauptstr. 5", "12345" and "Musterstadt".
                                    // Fewer than four tokens throws into the catch below, leaving
                                    // the tax number, phone, chart and path unset.
                                    string[] strasse = firma[2].Replace("\"", string.Empty).Split(' ');
                                    stamm.Strasse = strasse[0] + " " + strasse[1];
                                    stamm.Plz = strasse[2];
                                    stamm.Ort = strasse[3];

                                   
                                    
                                        // Column 3 carries the tax number and column 4 the phone
                                        // number.
                                        stamm.SteuerNummer = firma[3].Replace("\"", string.Empty);

                                        stamm.Telefon1 = firma[4].Replace("\"", string.Empty);


                                    // Column 5 names the chart of accounts. The marker text for no
                                    // chart leaves SKR and SkrArt untouched; any other text is
                                    // stored and flagged as supplied.
                                    if (firma[5].Replace("\"", string.Empty) != "Kein Kontenrahmen")
                                    {
                                        try
                                        {
                                            stamm.SKR = firma[5].Replace("\"", string.Empty);
                                            stamm.SkrArt = "angeliefert";
                                        }
                                        catch (Exception)
                                        {

                                            
                                        }              
                                    }
                                    else
                                    {
                                    }


                                    // The folder of the company master is kept as the location of
                                    // the original accounting data, and the short provider name is
                                    // stamped on the record.
                                    stamm.PathOriginalFibu = FI.DirectoryName;

                                    // setze providername in mandantenstamm
                                    stamm.Provider = NameDerKlasse.Split('.').Last();

                                }
                                else { }
                            }
                        }
                    }
                }
                #endregion

                catch (Exception e)
                {

                    // A failure while reading the company master is only shown to the user; the
                    // method then continues with the fiscal-year stage.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);

                }

                // WirtschaftsJahr ermitteln
                #region
                try
                {
                    List<string> csvFiles = new List<string>();
                    List<string> LinesMehrwersteuerZusammenfassungCSV = new List<string>();

                    // The fiscal year comes from the VAT summary's file name, not its content;
                    // only the first matching file is used.
                    csvFiles = Directory.EnumerateFiles(PathZeitraum, "mehrwertsteuerzusammenfassung*.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (csvFiles.Count > 0)
                    {
                        FI = new FileInfo(csvFiles[0]);
                        // A name such as MehrwertsteuerZusammenfassungNNNN.csv leaves "NNNN" once
                        // the prefix and extension are removed.
                        stamm.Jahr = FI.Name.Replace("MehrwertsteuerZusammenfassung", string.Empty).Replace(".csv", string.Empty);

                        long testLong;


                        // Replace is case-sensitive, so a name with different casing or extra text
                        // leaves a non-numeric remainder; TryParse then fails and all fiscal-year
                        // fields are cleared to empty strings.
                        if (Int64.TryParse(stamm.Jahr, out testLong))
                        {
                            // A numeric remainder is taken as a calendar fiscal year running from
                            // 01.01.NNNN to 31.12.NNNN, stored both as parts and as dotted
                            // strings.
                            stamm.WjBeginnTag = "01";
                            stamm.WjBeginnMonat = "01";
                            stamm.WjBeginnJahr = stamm.Jahr;
                            stamm.WjBeginn = stamm.WjBeginnTag + "." + stamm.WjBeginnMonat + "." + stamm.WjBeginnJahr;

                            stamm.WjEndeTag = "31";
                            stamm.WjEndeMonat = "12";
                            stamm.WjEndeJahr = stamm.Jahr;
                            stamm.WjEnde = stamm.WjEndeTag + "." + stamm.WjEndeMonat + "." + stamm.WjEndeJahr;

                        }
                        else
                        {

                            //try to Skip
                            stamm.WjBeginnTag = string.Empty;
                            stamm.WjBeginnMonat = string.Empty;
                            stamm.WjBeginnJahr = string.Empty;
                            stamm.WjBeginn = string.Empty;

                            stamm.WjEndeTag = string.Empty;
                            stamm.WjEndeMonat = string.Empty;
                            stamm.WjEndeJahr = string.Empty;
                            stamm.WjEnde = string.Empty;

                            
                        }

                    }
                }
                #endregion
                catch (Exception)
                {


                    //try to Skip
                }

                 

                // SkrParameter


                    // Kennzeichen: Sachkontenlänge, Debitorenlänge, KreditorenLänge

                   // ermittelten Kontenrahmen nach Mandantenstamm schreiben
                    
                    try
                    {

                    List<string> csvFiles = new List<string>();
                    List<string> kontenplanFiles = new List<string>();
                      
                    csvFiles = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (csvFiles.Count > 0)
                        {
                            string skrPara_Bank = string.Empty;
                            string skrPara_Forderung = string.Empty;
                            string skrPara_Geldtransit = string.Empty;
                            string skrPara_Kasse = string.Empty;
                            string skrPara_edv = string.Empty;
                            string skrPara_Sv = string.Empty;         // Saldovortraege   SvKtoSa
                            string skrPara_Verbindlichkeiten = string.Empty;

                           

                            // Chart parameters: for each keyword below, the first chart row whose
                            // description in column 1 starts with it, ignoring quotes and case,
                            // supplies the number in column 4. Parsing through Int64 drops leading
                            // zeros, e.g. "01800" becomes "1800". A keyword without a matching row
                            // leaves its value empty, while a short row or a non-numeric number
                            // throws and the catch abandons the whole stage, SkrParameter
                            // included.
                            kontenplanFiles = File.ReadAllLines(csvFiles[0], encoding: encoding).ToList();

                            // BankenKonto - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                // The description is lower-cased so the keyword test ignores case;
                                // a row with fewer than two columns throws here.
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("bank"))
                                {
                                    skrPara_Bank = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Bank = Convert.ToString(Convert.ToInt64(skrPara_Bank));

                                    break;
                                }
                            }

                            // Forderungen - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("forderungen"))
                                {
                                    skrPara_Forderung = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Forderung = Convert.ToString(Convert.ToInt64(skrPara_Forderung));

                                    break;
                                }
                            }

                            // geldtransit - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("geldtransit"))
                                {
                                    skrPara_Geldtransit = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Geldtransit = Convert.ToString(Convert.ToInt64(skrPara_Geldtransit));

                                    break;
                                }
                            }

                            // Kasse - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("kasse"))
                                {
                                    skrPara_Kasse = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Kasse = Convert.ToString(Convert.ToInt64(skrPara_Kasse));

                                    break;
                                }
                            }

                            // edv - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("edv"))
                                {
                                    skrPara_edv = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_edv = Convert.ToString(Convert.ToInt64(skrPara_edv));

                                    break;
                                }
                            }

                            // Saldovorträge - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                // The keyword contains an umlaut, so this match depends on the
                                // configured encoding decoding the file correctly.
                                if (line.StartsWith("saldenvorträge"))
                                {
                                    skrPara_Sv = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Sv = Convert.ToString(Convert.ToInt64(skrPara_Sv));

                                    break;
                                }
                            }

                            // Verbindlichkeiten - Länge
                            for (int row = 0; row < kontenplanFiles.Count; row++)
                            {
                                string line = kontenplanFiles[row].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();

                                if (line.StartsWith("verbindlichkeiten"))
                                {
                                    skrPara_Verbindlichkeiten = kontenplanFiles[row].Split(';').ElementAt(4).Replace("\"", string.Empty);
                                    skrPara_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(skrPara_Verbindlichkeiten));

                                    break;
                                }
                            }

                            // SkrParameter receives all seven values, empty ones included;
                            // LaengeSachkonten is read only after this call.
                            stamm.SkrParameter(stamm, skrPara_Bank, skrPara_Forderung, skrPara_Geldtransit, skrPara_Kasse, skrPara_edv, skrPara_Sv, skrPara_Verbindlichkeiten);


                            // Länge Personenkonten = Länge Sachkonten + 1
                            if (!String.IsNullOrEmpty(stamm.LaengeSachkonten))
                            {
                                // Personal accounts are one digit longer than ledger accounts,
                                // e.g. a ledger length of "4" gives "5". A non-numeric length
                                // throws into the stage catch.
                                stamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(stamm.LaengeSachkonten) + 1);

                                stamm.Art_Laenge_Sachkonten = "ermittelt";
                                stamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                            }
                              


                        }
                        csvFiles.Clear();
                        kontenplanFiles.Clear();
                    }
                    catch (Exception)
                    {
                        
                       
                    }
            }

            string jsonName = "dtb_mandant2.csv";
            List<string> jsonNameInDirectory = new List<string>();
            // A previously saved client record found anywhere below PathZeitraum under this exact
            // name is handed to MandantenstammGespeichert together with the derived record. Every
            // path that has not returned early reaches this step.
            jsonNameInDirectory = Directory.EnumerateFiles(PathZeitraum, jsonName, SearchOption.AllDirectories).ToList();
            

            if (jsonNameInDirectory.Count > 0)
            {
                stamm.MandantenstammGespeichert(stamm, jsonNameInDirectory);
            }
            else { }

            // Ergebnis an die GUI übergeben
            listStamm.Add(stamm);
            return listStamm;
        }

        /// <summary>
        /// Import entry point. Files are found by name keyword and then read in a fixed order:
        /// chart of accounts first, then postings from either the journal
        /// (Aufbereitung_Buchungssatz 0) or the trial balance (1), then the trial balance again for
        /// balances. Any other mode value builds no postings at all. A missing trial balance is
        /// reported as an error, but accounts and journal postings already added stay in
        /// thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Pfade aus Import verwenden
            // das wird durch die Zip-Dateien erstmal eingeschränkt

            #region
            FileInfo fi;

            string path_csv_kontenplan = string.Empty;
            string path_csv_journal = string.Empty;
            string path_csv_saldenliste = string.Empty;
            #endregion

            #region Pfadsuche Datrien zum Einlesen
            // The search covers all subfolders of Path_Import. The keyword tests form an else-if
            // chain in the order chart, journal, trial balance, so a name containing two keywords
            // is used for the first only, and with several files per keyword the last one
            // enumerated wins. A path is kept only when the user selected a matching option;
            // otherwise it stays empty and that reader is skipped.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                fi = new FileInfo(item);
                string item_ToLower =  fi.Name.ToLower();

                if (item_ToLower.Contains("kontenplan"))
                {
                    if (faktoren.Chk_Debitoren == true || faktoren.Chk_Kreditoren == true || faktoren.Chk_Sachkonten == true)
                    {
                        path_csv_kontenplan = fi.FullName;
                    }
                    else { }
                }
                else if (item_ToLower.Contains("journal"))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        path_csv_journal = fi.FullName;
                    }
                    else { }
                }
                else if (item_ToLower.Contains("summensaldenliste"))
                {
                    if (faktoren.Chk_Saldenlisten == true)
                    {
                        path_csv_saldenliste = fi.FullName;
                    }
                    else { }
                }
                else { }
            }
            #endregion

            #region Konten
            if (!String.IsNullOrEmpty(path_csv_kontenplan))
            {
                Konten(path_csv_kontenplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
               
            }
            #endregion

            #region Buchungen
            // Mode 0 builds postings line by line from the journal; mode 1 instead synthesises
            // opening and movement postings from the trial balance.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!String.IsNullOrEmpty(path_csv_journal))
                {
                    Buchungen(path_csv_journal, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                else { }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!String.IsNullOrEmpty(path_csv_saldenliste))
                {
                    Buchungen_Saldenliste(path_csv_saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                else { }
            }
            else { }
            #endregion

            #region Saldenliste
            // The trial-balance path is set only when Chk_Saldenlisten is ticked. Unticking it
            // therefore skips the balances, shows this error and, in mode 1, also leaves the
            // import without postings.
            if (!String.IsNullOrEmpty(path_csv_saldenliste))
            {
                Saldenliste(path_csv_saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);

            }
            #endregion
        }

        /// <summary>
        /// Reads the chart of accounts and sorts each row into ledger accounts, debtors or
        /// creditors on thirdPartyProvidersImport, plus sub-accounts for ledger rows. Column 0
        /// holds "number · short name" joined by a middle dot, column 1 the full description. Each
        /// row is converted through kontenrahmen_Alt and classified by its converted number against
        /// the Faktoren ranges. A row error asks the user via ErrorResult: OK skips the row, any
        /// other answer returns at once and also skips the final sorting.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> csv_kontenplan_BueroEasy = new List<string[]>();
            // PrepareData is called with a semicolon separator; quotes are removed field by field
            // below.
            csv_kontenplan_BueroEasy = Faktoren.PrepareData(path, new string[] { ";" }, encoding: encoding);

            int statusZeile = 0;

           

            foreach (string[] zeile in csv_kontenplan_BueroEasy)
            {
                statusZeile++;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto ukto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    #region Sachkonto | Personenkonto
                    // Every account is dated to the fiscal-year start and stamped with the new
                    // client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Konto | Bezeichnung
                    // "1200 · Bank" splits into "1200 " and " Bank". A row without the middle dot
                    // has no second part and throws at the short-name step, which sends it to the
                    // row error handling.
                    string[] _konto_ = zeile[0].Replace("\"", "").Split(new char[] { '·' });

                    sachkonto.AltKonto = _konto_[0].TrimEnd();

                    // Wertebereinigung überprüfen
                    double testDblKtoNr;
                    // A numeric number is normalised through double, so "01200" becomes "1200";
                    // non-numeric text is kept as it is and left to the converter.
                    if (Double.TryParse(sachkonto.AltKonto, out testDblKtoNr))
                    {
                        sachkonto.AltKonto = testDblKtoNr.ToString();
                    }
                    else { /* Fehler: EKA = 5000 | Skipp */ }
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double kontoDbl;
                    // A number the converter could not turn into a numeric string is rejected:
                    // without a chart change it goes to the static hint list for the user, with a
                    // chart change it is dropped silently.
                    if (!double.TryParse(sachkonto.KONTO, out kontoDbl))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                        else { }                        
                    }

                    sachkonto.KURZBEZ = _konto_[1].TrimStart();
                    sachkonto.BEZEICHNUNG = zeile[1].Replace("\"", string.Empty);



                    #region UmskonternummerUmsetzten gültig für Sachkonten|Personenkonten Unterkonten
                    // überprüfung ob UKTO ja / nein
                    string[] _ukto = sachkonto.KONTO.Split(new char[] { '.' });

                    // A converted number containing a dot marks a sub-account: "1200.1" keeps
                    // "1200" as the ledger account and passes sub-number "1", the description and
                    // the base account to UnterkontoSachkontoErmitteln. The ledger account's own
                    // short name and description are then blanked.
                    if (_ukto.Length > 1)
                    {
                        sachkonto.KONTO = _ukto[0];

                        ukto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _ukto[1], sachkonto.BEZEICHNUNG, _ukto[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                    else { }
                    #endregion

                    // vorsichtshalber zusätzliche letzte Prüfung um zu gewährleisten das alle Konten auf der selben Länge sind
                    double intKto;
                    // Only a numeric number is brought to the common length by
                    // Sachkonto_Nummern_Erweitern; a non-numeric one throws at the Int64
                    // conversion below.
                    if (Double.TryParse(sachkonto.KONTO, out intKto))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else { }

                    #region Zuordnung
                    // Classification by converted number: below Neu_Skr_Von_Debitoren is a ledger
                    // account, above Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren a
                    // debtor, everything else a creditor. With debtors from 10000, ledger accounts
                    // up to 9999 and creditors from 70000, 1200 is a ledger account, 10005 a
                    // debtor and 70010 a creditor.
                    if (Convert.ToInt64(sachkonto.KONTO) <  faktoren.Neu_Skr_Von_Debitoren)
                    {
                        #region Sachkonto
                        sachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);



                        #region UKTO
                        // The sub-account is kept only for ledger accounts, and only when
                        // UnterkontoSachkontoErmitteln set its record type to "UK".
                        if (ukto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(ukto);
                        }
                        else { }
                        #endregion
                        #endregion
                    }
                    else if (Convert.ToInt64(sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(sachkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        #region Debitor
                        personenkonto.AltKonto = sachkonto.AltKonto;

                        // Wertebereinigung überprüfen
                        double testDblKtoNrDebitoren;
                        if (Double.TryParse(personenkonto.AltKonto, out testDblKtoNrDebitoren))
                        {
                            personenkonto.AltKonto = testDblKtoNrDebitoren.ToString();
                        }
                        else { /* Fehler: EKA = 5000 | Skipp */ }

                        // Debtors are converted again from the old number with the
                        // personal-account converter, not taken from the ledger conversion above.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);


                        // A multiplier above 1 scales the number, e.g. 10005 with multiplier 10
                        // becomes 100050; the result must then lie within the debtor range.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        else { }

                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // An out-of-range debtor asks the user: OK lists it in the static
                            // personal-account hint list and goes on, while any other answer ends
                            // the whole chart import and leaves the lists unsorted.
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                            
                        }
                        else { }
                        // Debtors take both short name and description from the full description
                        // in column 1.
                        personenkonto.KURZBEZ = zeile[1].Replace("\"", string.Empty);
                        personenkonto.BEZEICHNUNG = zeile[1].Replace("\"", string.Empty);

                        personenkonto.TypKonto = "D";

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        #endregion
                    }
                    else
                    {
                        #region Kreditor
                        // Every number not classified above ends here; it goes through the same
                        // conversion, multiplier and user prompt as a debtor, but is checked
                        // against the creditor range.
                        personenkonto.AltKonto = sachkonto.AltKonto;

                        // Wertebereinigung überprüfen
                        double testDblKtoNrKreditoren;
                        if (Double.TryParse(personenkonto.AltKonto, out testDblKtoNrKreditoren))
                        {
                            personenkonto.AltKonto = testDblKtoNrKreditoren.ToString();
                        }
                        else { /* Fehler: EKA = 5000 | Skipp */ }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        else { }

                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }

                        }
                        else { }
                        personenkonto.KURZBEZ = zeile[1].Replace("\"", string.Empty);
                        personenkonto.BEZEICHNUNG = zeile[1].Replace("\"", string.Empty);

                        personenkonto.TypKonto = "K";

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        #endregion
                    }
                    #endregion
                    #endregion
                    #endregion
                }
                catch (Exception ex)
                {
                    #region
                    // Any unexpected failure in a row is reported with the 1-based row counter: OK
                    // skips the row, any other answer ends the import without sorting.
                    if (sachkonto.ErrorResult(ex, statusZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                    #endregion
                }       }
            // After all rows the buffer is released and the four lists are reordered numerically
            // rather than as text, so "900" comes before "1200"; entries already present from
            // earlier calls are sorted in as well.
            csv_kontenplan_BueroEasy.Clear();

            // Sortierung
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each journal row into one posting on the row's account against the clearing
        /// account. Columns used: 0 entry number, 1 date, 2 voucher number, 4 text, 5 account as
        /// "number · name", 6 free field, 7 debit, 8 credit. Rows without an account, on skipped
        /// accounts, with a rejected account conversion or with a zero net amount are left out.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
      
            List<string[]> csv_journal_BueroEasy = new List<string[]>();
            csv_journal_BueroEasy = Faktoren.PrepareData(path, new string[] { ";" }, encoding: encoding);

            int statusZeile = 0;
          

            foreach (string[] zeile in csv_journal_BueroEasy)
            {
                statusZeile++;

                Buchung buchung = new Buchung();
                Unterkonto ukto = new Unterkonto();

                try
                {
                    #region

                        //Mandant
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                                                           
                        //BuchungsId
                        buchung.Buchungssatznummer = zeile[0].Replace("\"", "");

                        // für SortNummer
                        buchung.SortNumber = buchung.Buchungssatznummer;

                        //Datum
                        buchung.BUCHUNGSDATUMTAG = zeile[1].Replace("\"", string.Empty);
                        // The fiscal-year month is derived from Wj_Beginn and the entry date; the
                        // calendar month and year come from parsing the same date with the current
                        // culture.
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                        buchung.KaldenderJahrMonat = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString());
                        buchung.KaldenderJahrJahr = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString());

                        if (String.IsNullOrWhiteSpace(zeile[5].Replace("\"","")))
                            continue;
                       

                        //Sachkonto
                        string[] sachkonto = zeile[5].Replace("\"", "").Split(new char[] { '·' });

                        // The account part is parsed as Int64, so leading zeros vanish and text
                        // throws into the row handler.
                        buchung.AltKonto = Convert.ToInt64(sachkonto[0].TrimEnd()).ToString();

                        // Wertebereinigung überprüfen
                        double testDblKtoNr;
                        if (Double.TryParse(buchung.AltKonto, out testDblKtoNr))
                        {
                            buchung.AltKonto = testDblKtoNr.ToString();
                        }
                        else { /* Fehler: EKA = 5000 | Skipp */ }

                        ////// überspringzuordnung
                        bool testbool = false;
                        double testDblKto;
                        if (Double.TryParse(buchung.AltKonto, out testDblKto))
                        {
                            // Accounts that SkipKonto_Check flags on the old chart are dropped
                            // before any conversion.
                            testbool = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            testbool = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                       
                        if (testbool == true)
                            continue;

                        // Ermittlung der korrekten Kontonummer mit Berücksichtigung
                        // Mandant
                        // Personenkontenlänge wichtig: Unterscheidung zwischen Personenkonten - und Sachkonten - Konvertierung
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, ukto).ToString();

                        // Ermitteln_Konto may mark the posting as rejected; such postings go to
                        // the static hint list instead of the result.
                        if (buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                        else { }

                        //Belegdatum
                        buchung.BELEGDATUM = zeile[1].Replace("\"", string.Empty).Replace("-",".");
                        // The date column is reused as voucher date with dashes turned into dots,
                        // so dd-mm-yyyy becomes dd.mm.yyyy, and it is then checked against the
                        // booking date by BelegdatumsPruefung_mit_BuchungsdatumTag.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        //Belegnr
                        buchung.BELEGNR = zeile[2].Replace("\"", string.Empty);

                        //Buchungstext
                        buchung.BUCHUNGSTEXT = zeile[4].Replace("\"", string.Empty).Replace(";", string.Empty);

                        //Gegenkonto
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // The counter-account is always the configured clearing account; no column
                        // of the journal supplies it.
                        buchung.GEGENKONTO = buchung.AltGegenkonto;

                        // Fremdbelegfeld 1
                        buchung.BU_FREIESFELD1 = zeile[6].Replace("\"", string.Empty);

                        //Betrag
                        if (String.IsNullOrWhiteSpace(zeile[7].Replace("\"", "")))
                            buchung.BetragSoll = 0;
                        else
                            buchung.BetragSoll = Convert.ToDouble(zeile[7].Replace("\"", ""));

                        if (String.IsNullOrWhiteSpace(zeile[8].Replace("\"", "")))
                            buchung.BetragHaben = 0;
                        else
                            buchung.BetragHaben = Convert.ToDouble(zeile[8].Replace("\"", ""));

                        //Nullbelege erst ab hier filtern

                        buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben,2);

                        // Net amount is debit minus credit rounded to two places, so a debit of
                        // 119.00 gives 119 and a credit of 50.50 gives -50.5. Zero results,
                        // including rows where both sides cancel, are dropped only here, after the
                        // account checks.
                        if (buchung.BETRAG == 0)
                            continue;

                        // Kontenblattparameter Testfall
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // The type is chosen from the old number times the personal-account
                            // multiplier: within the debtor range "D", else within the creditor
                            // range "K", otherwise "S". With multiplier 10 and debtors from 100000
                            // to 199999, old account 10005 gives 100050 and is typed "D".
                            buchung.TypKonto = "D";
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            buchung.TypKonto = "K";
                        }
                        else
                        {
                            buchung.TypKonto = "S";
                        }
                        //Kontenblattparameter Gegenkonto

                        buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);

                        // KontenblattGegenkonto has just been given the clearing account and the
                        // signed amount; the finished posting is then appended in file order.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    #endregion
                }

                catch (Exception ex)
                {
                    #region
                    // Per-row failures, such as unparsable dates or amounts, go to ErrorResult
                    // with the 1-based row counter: OK skips the row, any other answer stops the
                    // journal import and keeps earlier postings.
                    if (buchung.ErrorResult(ex, statusZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                    #endregion
                }
            }
            csv_journal_BueroEasy.Clear();
        }

        /// <summary>
        /// Synthesises postings from the trial balance instead of the journal. Each row with a
        /// "number · name" account can yield up to three postings on the converted account: the
        /// opening balance from column 1 against a carry-forward account, and the debit and credit
        /// movements from columns 2 and 3 against the clearing account. Zero values produce no
        /// posting, and each voucher number joins the new account and fiscal-year month, e.g.
        /// "1200_1".
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> csv_saldenliste_BueroEasy = new List<string[]>();
            csv_saldenliste_BueroEasy = Faktoren.PrepareData(path, new string[] { ";" }, encoding: encoding);

            int statusZeile = 0;


            foreach (string[] zeile in csv_saldenliste_BueroEasy)
            {
                statusZeile++;

                Saldo saldo = new Saldo();
                // This first Buchung only resolves the account; its results are copied into konto,
                // kontoUebertrag and uktoUebertrag, and it is never added itself.
                Buchung buchung = new Buchung();
                Unterkonto ukto = new Unterkonto();

                // Stays 0, so every posting built here carries BUCHUNGSKREIS 0.
                int buschungsSsl = 0;
                string konto = string.Empty;
                string kontoUebertrag = string.Empty;
                string uktoUebertrag = string.Empty;

                try
                {
                        #region Sachkonto | Bezeichnung

                        string[] _konto_ = zeile[0].Replace("\"", "").Split(new char[] { '·' });

                        // Rows without the middle-dot separator are skipped.
                        if (_konto_.Length < 2)
                            continue;

                        buchung.AltKonto = Convert.ToInt64(_konto_[0].TrimEnd()).ToString();
                        

                        double testDblKtoNr;
                        if (Double.TryParse(buchung.AltKonto, out testDblKtoNr))
                        {
                            buchung.AltKonto = testDblKtoNr.ToString();
                        }
                        else { /* Fehler: EKA = 5000 | Skipp */ }

                        // überspringzuordnung
                        bool testbool = false;
                        double testDblKto;
                        if (Double.TryParse(buchung.AltKonto, out testDblKto))
                        {
                            testbool = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            testbool = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (testbool == true)
                            continue;
                        // ende Zuordnung

                        // Ermittlung der korrekten Kontonummer mit Berücksichtigung
                        // Mandant
                        // Personenkontenlänge wichtig: Unterscheidung zwischen Personenkonten - und Sachkonten - Konvertierung

                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, ukto).ToString();
                        if (buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                        else { }

                        // The resolved old number, new number and sub-account are kept because
                        // each generated posting starts from a fresh Buchung. Rows whose new
                        // number is one of the three carry-forward accounts are then skipped
                        // entirely, movements included.
                        konto = buchung.AltKonto;
                        kontoUebertrag = buchung.KONTO;
                        uktoUebertrag = buchung.UKONTO_KONTO;

                        // Saldenvortragskonten überspringen
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                            continue;
                        #endregion

                        //EBSaldo
                        saldo.EbSaldo = Convert.ToDouble(zeile[1].Replace("\"", ""));

                            // Opening balance: posted with BUCHUNGSSL "7" in fiscal-year month 1,
                            // carrying the signed balance as amount.
                            if (saldo.EbSaldo != 0)
                            {
                                buchung = new Buchung();
                                ukto = new Unterkonto();
                                //EBSaldoVortrag

                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                buchung.BUCHUNGSKREIS = buschungsSsl;
                                buchung.BUCHUNGSSL = "7";

                                buchung.AltKonto = konto;
                                buchung.KONTO = kontoUebertrag;
                                buchung.UKONTO_KONTO = uktoUebertrag;

                              

                                // The carry-forward counter-account depends on the old number:
                                // times the ledger multiplier within the ledger range gives the
                                // ledger carry-forward account, times the personal multiplier
                                // within the debtor range the debtor one, anything else the
                                // creditor one.
                                if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                }
                                else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                }
                                else
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                }
                                

                                buchung.BETRAG = saldo.EbSaldo;

                                buchung.WjMonat = 1;
                                // BuchungsMonat turns fiscal-year month 1 into a date, written
                                // with the current culture's short date pattern and parsed back
                                // for calendar month and year.
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                                buchung.KaldenderJahrMonat = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString());
                                buchung.KaldenderJahrJahr = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString());

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                                buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";


                               
                              
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                            }

                            //JVKZSoll
                            saldo.JvkzSoll = Convert.ToDouble(zeile[2].Replace("\"", ""));

                            /// null Buchung unterbinden
                            if (saldo.JvkzSoll != 0)
                            {
                                // Debit movement for the year: posted positive with BUCHUNGSSL "4"
                                // against the clearing account, in the month returned by
                                // Saldo_LetzterMonat_WjMonat.
                                buchung = new Buchung();
                                ukto = new Unterkonto();

                                // JVKZSollNeuerDatensatz
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                buchung.BUCHUNGSKREIS = buschungsSsl;
                                buchung.BUCHUNGSSL = "4";

                                // KontenzuordnungAlt
                                buchung.AltKonto = konto;

                                //KontenzuordnungNeu
                                buchung.KONTO = kontoUebertrag;
                                buchung.UKONTO_KONTO = uktoUebertrag;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // BetragNeu
                                buchung.BETRAG = saldo.JvkzSoll;

                                // Monatsdarstellung
                                buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);


                                // BuchungsdatumNeu
                                // MonatsUmwandlungsRoutine
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();


                                buchung.KaldenderJahrMonat = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString());
                                buchung.KaldenderJahrJahr = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString());

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                                //Buchungstext
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }

                            //JVKZHaben
                            saldo.JvkZHaben = Convert.ToDouble(zeile[3].Replace("\"", ""));

                            // Credit movement is negated, so a credit of 300 becomes -300, keeping
                            // debit positive and credit negative as in the journal import.
                            if (saldo.JvkZHaben != 0)
                            {
                                buchung = new Buchung();
                                ukto = new Unterkonto();

                                // JVKZHabenNeuDatensatz
                                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                                buchung.BUCHUNGSKREIS = buschungsSsl;
                                buchung.BUCHUNGSSL = "4";

                                // KontenzuordnungAlt
                                buchung.AltKonto = konto;

                                //KontenzuordnungNeu
                                buchung.KONTO = kontoUebertrag;
                                buchung.UKONTO_KONTO = uktoUebertrag;
                                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Betrag Neu
                                buchung.BETRAG = saldo.JvkZHaben * -1;

                                // Monatsdarstellung
                                buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                                //BuchungsdatumNeu
                                // MonatsUmwandlungsRoutine
                                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                                buchung.KaldenderJahrMonat = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString());
                                buchung.KaldenderJahrJahr = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString());

                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();

                                //Buchungstext
                                buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                }

                catch (Exception ex)
                {
                    #region
                    // A parse failure in any column ends the row via ErrorResult; postings already
                    // added for that row stay in the list.
                    if (buchung.ErrorResult(ex, statusZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                    #endregion
                }
            }
            csv_saldenliste_BueroEasy.Clear();
        }

        /// <summary>
        /// Builds the balance lists from the trial balance: one Saldo per account row, dated to the
        /// fiscal-year end, with the opening balance split into a debit or credit side, the yearly
        /// movements, their net, a last-month figure and the end balance as delivered in column 4.
        /// In mode 0 it also adds an opening-balance posting per non-zero account. The three result
        /// lists replace whatever thirdPartyProvidersImport held before.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // SaldenListe
            List<Saldo> stammSaldenList = new List<Saldo>();
            List<Saldo> stammSaldenListDebi = new List<Saldo>();
            List<Saldo> stammSaldenListKredi = new List<Saldo>();

            List<string[]> csv_saldenliste_BueroEasy = new List<string[]>();
            csv_saldenliste_BueroEasy = Faktoren.PrepareData(path, new string[] { ";" }, encoding: encoding);

            int statusZeile = 0;

            

            foreach (string[] zeile in csv_saldenliste_BueroEasy)
            {
                statusZeile++;

                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto ukto = new Unterkonto();

                try
                {
                    #region
                        // - 1
                        //Datum
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                        // - 2
                        // Gegenkonto | Verrechnungskonto
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // - 3.0
                        //Mandant
                        saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                        #region Sachkonto | Bezeichnung
                        string[] _konto_ = zeile[0].Replace("\"", "").Split(new char[] { '·' });

                        if (_konto_.Length < 2)
                            continue;

                        saldo.AltKonto = Convert.ToInt64(_konto_[0].TrimEnd()).ToString();

                        // Balances use the chart converter for every account, debtors and
                        // creditors included, then drop any sub-account suffix after the dot and
                        // extend the number via NEU_KontoNummernErweiternKonto.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan (saldo.AltKonto, faktoren.KrWechselAktiv);
                        saldo.BEZEICHNUNG = _konto_[1].TrimStart();

                        #region UmskonternummerUmsetzten gültig für Sachkonten|Personenkonten Unterkonten
                        // überprüfung ob UKTO ja / nein
                        string[] _ukto = saldo.KONTO.Split(new char[] { '.' });

                        if (_ukto.Length > 1)
                        {
                            saldo.KONTO = _ukto[0];
                        }
                        else { }
                        // EndeDatenumformung
                        #endregion

                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                        // - 4
                        // EBSaldo
                        saldo.EbSaldo = Convert.ToDouble(zeile[1].Replace("\"", ""));

                        // Ebsaldo - Kennzeichen
                        if (saldo.EbSaldo < 0)
                        {
                            // A negative opening balance goes to the credit side as a positive
                            // value, e.g. -250 gives EbHaben 250; zero or positive goes to EbSoll.
                            saldo.EbHaben = saldo.EbSaldo * -1;
                        }
                        else
                        {
                            saldo.EbSoll = saldo.EbSaldo;
                        }
                       
                        //JahresVorKennzeichenSoll - BetragNeu
                        saldo.JvkzSoll = Convert.ToDouble(zeile[2].Replace("\"", ""));

                        //JahresVorKennzeichenHaben - BetragNeu
                        saldo.JvkZHaben = Convert.ToDouble(zeile[3].Replace("\"", ""));

                        //- 5
                        // Jahresbewegung

                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        //Monatsberechnung
                        saldo.SaldoLetzterMonat(Convert.ToDouble(zeile[2].Replace("\"", "")), Convert.ToDouble(zeile[3].Replace("\"", "")), faktoren);

                        // - 6
                        // EndSaldo

                        #region bei Abweichungen zwischen Istsaldendatei und eigener Saldenberechnung muss die Berechnung nach unten gesetztw erden
                        saldo.EndSaldo = Convert.ToDouble(zeile[4].Replace("\"", ""));
                        #endregion
                        #endregion


                    #region Zuordnung

                    // The same range rules as in Konten choose the list. The saldo is added before
                    // the posting filters below, so carry-forward accounts still appear in the
                    // balance lists.
                    if (Convert.ToInt64(saldo.KONTO) <  faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldo.TypKonto = "S";
                        stammSaldenList.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldo.TypKonto = "D";
                        stammSaldenListDebi.Add(saldo);
                    }
                    else
                    {
                        saldo.TypKonto = "K";
                        stammSaldenListKredi.Add(saldo);
                    }

                    #endregion

                    // Only in mode 0: in mode 1 Buchungen_Saldenliste has already created opening
                    // postings, so this guard prevents a second set.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            #region
                            buchung = new Buchung();

                            // Entry and voucher numbers are "SV_" plus the 1-based row counter,
                            // e.g. row 12 gives "SV_12", which keeps them unique within one file.
                            buchung.Buchungssatznummer = "SV_" + Convert.ToString(statusZeile);
                            buchung.SortNumber = buchung.Buchungssatznummer;

                            // Übergabe der Werte für Tabellenansicht
                            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                            // The posting is dated to the fiscal-year start, so its fiscal-year
                            // month derives from Wj_Beginn compared with itself.
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                            buchung.KaldenderJahrMonat = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString());
                            buchung.KaldenderJahrJahr = (System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString());

                            // Balances on the carry-forward accounts themselves produce no opening
                            // posting.
                            buchung.KONTO = saldo.KONTO;

                            // Saldenvortragskonten ausfiltern
                            if (saldo.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString() || saldo.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || saldo.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                            { continue; } else { }

                            // UKTO-Konto-Eintrag erfolgt ermitelt über äquivalente SkrKonto, wichtig auch für Gegenkonto

                            string[] _ukto_ = saldo.KONTO.Split(new char[] { '.' });

                            if (_ukto_.Length > 1)
                            {
                                ukto.UnterkontoBuchungErmitteln(_ukto_[0], _ukto_[1]);
                                buchung.UKONTO_KONTO = ukto.UKTO_KONTONR;
                                buchung.KONTO = ukto.KONTO;
                            }
                            else { }

                            buchung.BELEGDATUM = faktoren.Wj_Beginn;
                            buchung.BELEGNR = "SV" + "_" + Convert.ToString(statusZeile);

                            buchung.BUCHUNGSTEXT = "SV" + "_" + Convert.ToString(statusZeile);

                            // The signed opening balance is the amount and is also kept as
                            // BetragSaldovortrag; BUCHUNGSSL "7" marks it like the opening
                            // postings of Buchungen_Saldenliste.
                            buchung.BETRAG = saldo.EbSaldo;
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.BUCHUNGSSL = "7";


                            buchung.AltKonto = saldo.AltKonto;

                            // The account range picks both the type and the matching carry-forward
                            // counter-account.
                            if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                            {
                                buchung.TypKonto = "S";
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                            {
                                buchung.TypKonto = "D";
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.TypKonto = "K";
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }


                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            #endregion
                        }
                #endregion
                }

                catch (Exception ex)
                {
                    #region
                    // Row failures go to ErrorResult: OK skips the row, any other answer returns
                    // before the lists are assigned.
                    if (saldo.ErrorResult(ex, statusZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                    #endregion
                }
            }
            // The lists are sorted numerically by new account number and assigned, replacing
            // earlier balance lists; an early return from the row handler skips this and leaves
            // the previous lists in place.
            csv_saldenliste_BueroEasy.Clear();
            // SaldenListe


            // Sortierung

            thirdPartyProvidersImport.ListeSaldenSachkonten   = stammSaldenList.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren    = stammSaldenListDebi.OrderBy(d => Convert.ToInt64(d.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren  = stammSaldenListKredi.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
