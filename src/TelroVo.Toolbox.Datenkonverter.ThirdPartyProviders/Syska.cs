/*
 * Reads a semicolon-separated accounting export described by an index.xml and turns it into
 * client, account, posting and balance records held by a ThirdPartyProvidersImport object.
 * CanConvert decides from file names alone whether the export fits.
 * MandantenstammAusWirtschaftsjahr reads company data and a few special ledger account numbers
 * before the import starts. DatenEinlesen then locates the data files and maps column names to
 * positions from index.xml. Next the master-data readers fill their lists and the shared label
 * dictionary, and only then do the posting and balance readers run, using those positions and
 * labels. Every reader works row by row, and a per-row dialog decides whether a faulty row is
 * skipped or the reader stops.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most capability flags return constant answers, while the reading logic sits in private
    /// methods called from DatenEinlesen. One instance holds the encoding and the label dictionary
    /// for all calls of a run. Dict_Beschriftungen lives on the instance and is never cleared, so
    /// labels gathered during one import stay present if the same instance is used for another
    /// import.
    /// </summary>
    public class Syska : IThirdPartyProvider
    {
        /// <summary>
        /// Used for every text read in this class: company data, chart of accounts, posting lines
        /// and period balances. All readers hand it to Faktoren.PrepareData or File.ReadAllLines,
        /// so changing it here changes how umlauts in names, addresses and posting texts come
        /// through in every list at once.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        #region IThirdPartyProvider Member

        /// <summary>
        /// Fixed answer. It matches the readers below: every posting that is not a carry-forward
        /// posting is booked against Neu_Skr_VerrechnungsKonto as its counter-account, and the
        /// counter-account from the source is not posted.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Settable switches kept for the provider contract; no method in this class reads
        /// Automatically or Buchungskreisverwaltung, so setting them changes nothing in how the
        /// export is read.
        /// </summary>
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Constant capability answers: fixed-asset data and open-item lists are off and cannot be
        /// switched on, while client, posting, debtor, creditor, ledger-account and balance data
        /// are offered and preselected. DatenEinlesen does not read these properties; it decides
        /// what to read from the Chk_ values on faktoren, so these constants only shape what a
        /// caller offers.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }
        public bool chk_Debitoren_Enabled { get { return true; } }                                  // Vorgabewert 
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }                                 // Vorgabewert 
        public bool chk_Kreditoren_Checked { get { return true; } }
        public bool chk_Mandant_Enabled { get { return true; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }                                 // Vorgabewert 
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// FreieFelder fits Buchungen, which keeps the raw and the converted counter-account of
        /// every posting line in BU_FREIESFELD1 and BU_FREIESFELD2. skipKonten_Standard goes with
        /// the SkipKonto_Check calls that drop flagged accounts in the posting readers.
        /// </summary>
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }


        /// <summary>
        /// Prefix handling is reported as unavailable. The master-data readers still read
        /// Praefix_Personen_Voranstellen from faktoren and put a prefix in front of a
        /// personal-account number when it is set there, so these constants do not switch that step
        /// off.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        /// <summary>
        /// Both prefix values are reported as 0 regardless of the settings on faktoren.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }



        /// <summary>
        /// Returns object.ToString(); without an override in this class that is the full type name,
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Syska.
        /// MandantenstammAusWirtschaftsjahr splits it on '.' and keeps the last part, giving Syska
        /// as the provider name stored on the client record.
        /// </summary>
        public string NameDerKlasse                         //der Klassenname
        {
            get { return (this.ToString()); }
        }


        /// <summary>
        /// Returns true only when the given paths together contain all four required files. File
        /// names are compared in lower case; the three data files may occur as part of a longer
        /// name, so export_FIBU_KONTO.TXT counts, while index.xml must be the whole name, so
        /// old_index.xml does not. Extra files are ignored, one path may satisfy several checks,
        /// and an empty sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string file1 = "fibu_firmendaten.txt";
            string file2 = "fibu_belegzeile.txt";
            string file3 = "fibu_konto.txt";
            string file4 = "index.xml";

            bool check1 = false;
            bool check2 = false;
            bool check3 = false;
            bool check4 = false;

            // Only the file name part of each path is checked, so folders in the path neither help
            // nor hurt the match.
            foreach (var FremdanbieterInfo in FremdanbieterInfos)
            {
                FileInfo di = new FileInfo(FremdanbieterInfo);
                if (di.Name.ToLower().Contains(file1)) check1 = true;
                if (di.Name.ToLower().Contains(file2)) check2 = true;
                if (di.Name.ToLower().Contains(file3)) check3 = true;
                if (di.Name.ToLower().Equals(file4)) check4 = true;
            }
            // The non-short-circuit & evaluates all four flags; as they are plain booleans the
            // result is the same as with &&, true only when every required file was seen.
            return check1 & check2 & check3 & check4;
        }

        /// <summary>
        /// The names this class answers for; SetControls compares against exactly this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> Rückgabewert = new List<string>();
            Rückgabewert.Add("Syska");

            return Rückgabewert;
        }

        /// <summary>
        /// True only when ProviderName equals an entry of EmbeddedProvider with exact,
        /// case-sensitive comparison, so "syska" or "Syska " give false. The loop stops at the
        /// first match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Rückgabewert = false;

            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Rückgabewert = true;
                    break;
                }
            }
            return Rückgabewert;
        }

        /// <summary>
        /// Builds a list holding exactly one client record for the chosen folder. In manual mode
        /// the analysis object checks the folder first. A folder split into several years is
        /// reported and returns a record with Result false and an empty client number. Otherwise
        /// company data and special account numbers are read, and a saved client file found
        /// anywhere below PathZeitraum is applied on top of the record last.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();

            List<Mandantenstamm> MandantenstammauflistungNeu = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only the exact value "manuell" runs the folder check. Any other value, null
            // included, sets Result to true without a check, so the reading steps below then take
            // the folder as it is.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else{
                mandantenstamm.Result = true;
            }

            // Result decides the path: true reads the export, false goes to the error branch
            // below.
            if (mandantenstamm.Result == true)            //passt alles
            {
                // A folder that the analysis split into one subfolder per year is not read here:
                // the user sees the list of new folders and gets back a record with Result false,
                // so conversion waits until one of those folders is chosen.
                if (analyse.MehrereJahreGefunden == true)          //mehr als ein Jahr im Export nach Unterordnern gefunden, dann weiter außerhalb analysieren
                {
                    string pathList = string.Empty;
                    foreach (var item in analyse.ListNeuesVerzeichnis)
                    {
                        pathList += item + "\r\n";
                    }
                    MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + pathList + "\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    // Empty client number and Result false mark the returned record as not usable;
                    // it is still the single entry of the returned list.
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    MandantenstammauflistungNeu.Add(mandantenstamm);
                    return MandantenstammauflistungNeu;
                }
                else               //weiter im akuellen Pfad
                {
                    #region Firmendaten ermitteln

                    // The company data, if present, fills short name, name, postal code, place and
                    // tax number of the client record.
                    List<string> filesEnumFirmendaten = new List<string>();
                    try
                    {
                        // Searches all subfolders and reads the first hit; with several matching
                        // files the enumeration order decides which one is used. No hit leaves the
                        // company fields unset without any message.
                        filesEnumFirmendaten = Directory.EnumerateFiles(PathZeitraum, "fibu_firmendaten.txt".ToLower(), SearchOption.AllDirectories).ToList();
                        if (filesEnumFirmendaten.Count > 0)
                        {
                            FileInfo originalDataFile = new FileInfo(filesEnumFirmendaten.FirstOrDefault());

                            // Only the first line of the file is used, split on ';' with no
                            // handling of semicolons inside quotes. If the first line is missing,
                            // FirstOrDefault gives null and Split throws, which the catch below
                            // handles.
                            string[] pathList = File.ReadAllLines(filesEnumFirmendaten.FirstOrDefault(), encoding).ToList().FirstOrDefault().Split(';');

                            // Fields are taken by fixed position with quotes stripped; column 5
                            // fills both short name and Name1. A first line with fewer than 15
                            // fields throws IndexOutOfRangeException, which the catch below
                            // handles.
                            mandantenstamm.Kurzbezeichnung = pathList[5].Replace("\"", "");
                            mandantenstamm.Name1 = pathList[5].Replace("\"", "");
                            mandantenstamm.Plz = pathList[9].Replace("\"", "");
                            mandantenstamm.Ort = pathList[7].Replace("\"", "");
                            mandantenstamm.SteuerNummer = pathList[14].Replace("\"", "");

                            // PathOriginalFibu is the folder of the company-data file, not
                            // PathZeitraum, so a file found in a subfolder yields that subfolder
                            // as the original data folder.
                            mandantenstamm.PathOriginalFibu = originalDataFile.DirectoryName;
                            // Example: the full type name ending in .Syska splits into parts on
                            // '.', and Last() keeps Syska.
                            mandantenstamm.Provider = ((this.NameDerKlasse).Split('.')).Last();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in this block is shown and replaces the record with a new
                        // empty one. Values set before, Result included, are lost, and the steps
                        // below then work on that fresh record.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        mandantenstamm = new Mandantenstamm();
                    }

                    #endregion

                    #region BilanzsozKonto auslesen

                    //fibu_konto.txt von CSV-Datei in einen Array einlesen
                    try
                    {
                        // Reads the chart of accounts a second way: fixed column positions find
                        // special ledger accounts by label, and the number lengths of personal
                        // accounts are gathered for Personen_Laengen.
                        List<string> filesEnumPFad = new List<string>();
                        List<string> fileList1txt = new List<string>();
                        List<int> numbers = new List<int>();
                        List<int> numbersDebitoren = new List<int>();
                        List<int> numbersKreditoren = new List<int>();

                        // The whole block is skipped without a message when no chart-of-accounts
                        // file exists below PathZeitraum; the first hit is used when there are
                        // several.
                        filesEnumPFad = Directory.EnumerateFiles(PathZeitraum, "fibu_konto.txt".ToLower(), SearchOption.AllDirectories).ToList();
                        if (filesEnumPFad.Count > 0)
                        {
                            // Column positions inside a chart-of-accounts row: logikID is the
                            // label column that the prefix searches compare against, logikKonto
                            // holds the account number, and column 6 holds the account kind ("ko",
                            // "de" or "ke").
                            int logikID = 10;
                            int logikKonto = 5;

                            // Each variable stays empty when no row matches its label prefix and
                            // is handed to SkrParameter as an empty string.
                            string ibanbanken = string.Empty;
                            string lieferanten = string.Empty;
                            string transitkonto = string.Empty;
                            string kasse = string.Empty;
                            string edv = string.Empty, svkontoSach = string.Empty, verbAn = string.Empty;


                            // Skip(1) drops the first line as a header. Unlike the master-data
                            // readers, this block uses fixed positions and not the index.xml
                            // mapping.
                            fileList1txt = File.ReadAllLines(filesEnumPFad[0], encoding).Skip(1).ToList();

                            // Each of the following loops scans from the top for the first ledger
                            // row (kind "ko") whose lower-cased label starts with a fixed prefix,
                            // takes its number and stops; later matching rows are ignored, and
                            // rows without enough columns throw into the empty catch below.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    ibanbanken = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    // Going through Int64 drops leading zeros, for example
                                    // "0001200" becomes "1200". A non-numeric number throws here,
                                    // and the empty catch below swallows it, so SkrParameter and
                                    // the length analysis are then skipped entirely.
                                    ibanbanken = Convert.ToString(Convert.ToInt64(ibanbanken));
                                    break;
                                }
                            }

                            // Same scan with another label prefix; the match goes to lieferanten.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("ford. a. lief. u. leist."))
                                {
                                    lieferanten = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    lieferanten = Convert.ToString(Convert.ToInt64(lieferanten));
                                    break;
                                }
                            }

                            // Same scan; the first match goes to transitkonto.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    transitkonto = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    transitkonto = Convert.ToString(Convert.ToInt64(transitkonto));
                                    break;
                                }
                            }

                            // Because the label is lower-cased before StartsWith, the match
                            // ignores case; a label such as "Kasse 2" also matches, so row order
                            // decides which cash account is taken.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    kasse = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    kasse = Convert.ToString(Convert.ToInt64(kasse));
                                    break;
                                }
                            }
                            // Same scan; only the first row whose label starts with "edv-" counts.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("edv-"))
                                {
                                    edv = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    edv = Convert.ToString(Convert.ToInt64(edv));
                                    break;
                                }
                            }

                            // Same scan; the match fills svkontoSach.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("svkonto sach"))
                                {
                                    svkontoSach = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    svkontoSach = Convert.ToString(Convert.ToInt64(svkontoSach));
                                    break;
                                }
                            }

                            // Last scan of this kind; the match fills verbAn before all seven
                            // values are passed on together.
                            for (int i = 0; i < fileList1txt.Count; i++)
                            {
                                if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ko") &&           //bei einem Sachkonto (SKR)
                                    fileList1txt[i].Split(';').ElementAt(logikID).Replace("\"", string.Empty).ToLower().StartsWith("verb. a. lief. u. leist."))
                                {
                                    verbAn = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);
                                    verbAn = Convert.ToString(Convert.ToInt64(verbAn));
                                    break;
                                }
                            }

                            // Hands all seven numbers to the client record at once; any of them
                            // may be an empty string when no row matched its prefix.
                            mandantenstamm.SkrParameter(mandantenstamm, ibanbanken, lieferanten, transitkonto, kasse, edv, svkontoSach, verbAn);

                            // True whenever the file had at least one data line. Here every
                            // non-ledger row adds the digit count of its account number to the
                            // lists passed to Personen_Laengen.
                            if (fileList1txt.Count > 0 )                         //erst hier wird das aktuelle File nach Personenkonten analysiert und Stellenlängen gefunden.
                            {
                                for (int i = 0; i < fileList1txt.Count; i++)
                                {
                                    // StartsWith here: any kind text beginning with "ko" counts as
                                    // a ledger account and is left out of the length analysis.
                                    if (!fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().StartsWith("ko")) //kein Sachkonto (SKR)
                                    {
                                        string konto = fileList1txt[i].Split(';').ElementAt(logikKonto).Replace("\"", string.Empty);    //das Konto ist

                                        double n;
                                        // Parsing through double and back drops leading zeros, so
                                        // "010001" becomes "10001" with length 5. A number with
                                        // letters stays as written and its own length is counted.
                                        if (double.TryParse(konto, out n))
                                        {
                                            konto = n.ToString();
                                        }


                                        // Only the kinds "de" and "ke" are counted. Each length
                                        // goes to its own list and also to numbers, so numbers
                                        // holds debtor and creditor lengths together; rows of any
                                        // other kind add nothing.
                                        if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("de"))
                                        {
                                            numbersDebitoren.Add(konto.Length);
                                            numbers.Add(konto.Length);
                                        }
                                        else if (fileList1txt[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("ke"))
                                        {
                                            numbersKreditoren.Add(konto.Length);
                                            numbers.Add(konto.Length);
                                        }
                                    }
                                }
                            }

                            // Receives the debtor, creditor and combined length lists as filled
                            // above; with no personal accounts all three lists are empty.
                            mandantenstamm.Personen_Laengen(mandantenstamm, numbersDebitoren,numbersKreditoren, numbers);       //calls method Personen_Laengen()
                        }

                        // Both lists are local, so clearing them only releases the lines earlier.
                        filesEnumPFad.Clear();
                        fileList1txt.Clear();
                    }
                    catch (Exception)
                    {
                    }
                    #endregion




                }
            }
            else
            {
                // On a failed check the analysis shows its result; an OK answer returns the record
                // as it is, any other answer falls through, so the saved-client lookup below still
                // runs.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    MandantenstammauflistungNeu.Add(mandantenstamm);
                    return MandantenstammauflistungNeu;
                }
            }

            #region Mandantenstamm (gespeichert) ermitteln

            List<string> filesEnumMandant = new List<string>();
            // Runs after a successful read and after a failed check not answered with OK. The
            // exact name dtb_mandant2.csv is searched in all subfolders, and the whole list of
            // hits is passed on.
            filesEnumMandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (filesEnumMandant.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, filesEnumMandant);
            }

            #endregion



            // The single record is returned even when reading the company data failed, so callers
            // learn of problems from its fields, not from an exception.
            MandantenstammauflistungNeu.Add(mandantenstamm);

            return MandantenstammauflistungNeu;
        }

        /// <summary>
        /// Maps a converted account number to its short label. The three master-data readers fill
        /// it, first label per number wins, and Saldenliste reads it, so master data must be read
        /// before balances for labels to appear. The field is never cleared.
        /// </summary>
        Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Runs the import in a fixed order: locate files, map columns from index.xml, read master
        /// data, then postings, then balances. Each reader fills lists on
        /// thirdPartyProvidersImport. The column maps must exist before any reader runs, and the
        /// label dictionary must be filled before Saldenliste uses it.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string path = string.Empty;
            string path_Personen = string.Empty;
            string path_Buchungen = string.Empty;
            string path_Saldenliste = string.Empty;

            #region Pfade sortieren für personenkonten, buchungen und saldenliste 

            // Looks at every .txt file in all subfolders. When several files match one name, the
            // one enumerated last overwrites the earlier path. A path stays empty when its data
            // kind is not selected, and an empty path later skips its reader.
            foreach (var type in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(type);
                string filename = fi.Name.ToLower();
                if (filename.Contains("fibu_konto.txt"))
                {
                    // One chart-of-accounts path serves debtors, creditors and ledger accounts, so
                    // selecting any of the three lets all three readers run on it.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        path = fi.FullName;
                    }
                }
                else if (filename.Contains("fibu_belegzeile.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fi.FullName;
                    }
                }
                else if (filename.Contains("fibu_periodensaldo.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldenliste = fi.FullName;
                    }
                }
                else { continue; }  //do nothing

            }

            #endregion

            // Must run before the readers: they look up every column position in the dictionaries
            // it fills, and with an empty map every reader skips all its rows.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);      //Datenfelder der CSV-Datei nach der index.xml von GDPdU zuordnen


            #region ListeStammPersonenkonto und ListeStammSachkonto

            // Debtors, creditors and ledger accounts read the same file, and each keeps only rows
            // of its own kind. Their order decides which label wins in Dict_Beschriftungen when
            // two accounts end up with the same new number.
            if (!string.IsNullOrEmpty(path))
            {
                Debitorenstamm(path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Kreditorenstamm(path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Sachkontenstamm(path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            #endregion

            #region Buchungen 

            // Mode 0 imports single posting lines; mode 1 builds postings from period balances;
            // any other value imports no postings. In mode 1 the balance file is needed, so
            // without it no postings are created.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchungen))
                {
                    Buchungen(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1 && !string.IsNullOrEmpty(path_Saldenliste))
            {
                // Mode 1 reads the balance file twice: once here to build postings and once in
                // Saldenliste to build the balance lists.
                Buchungen_Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion

            #region Saldenliste

            // The balance lists are read in every mode; in mode 0 Saldenliste also adds the
            // opening carry-forward postings.
            if (!string.IsNullOrEmpty(path_Saldenliste))
            {
                Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // A missing balance file only shows this error; master data and postings already
                // read stay in place.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            #endregion
        }

        /// <summary>
        /// Fills the three column maps from index.xml. For each table whose URL names one of the
        /// three data files, the Name of each child of VariableLength is mapped to its running
        /// position. The readers use those positions as field indexes into each split line. With a
        /// missing or unreadable index.xml the maps stay empty.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Fresh dictionaries on every call, so a map from an earlier run cannot mix with this
            // one.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string file4 = "index.xml";
            List<string> filesEnum = new List<string>();
            // Takes the first index.xml found in any subfolder; further copies are ignored.
            filesEnum = Directory.EnumerateFiles(faktoren.Path_Import, file4.ToLower(), SearchOption.AllDirectories).ToList();
            if (filesEnum.Count > 0)
            {
                // DirectoryInfo is used only to get the full path of the found file.
                DirectoryInfo originalDataFile = new DirectoryInfo(filesEnum.First());

                // The file was just found, so this check fails only if it disappeared in between;
                // then the error box below is shown.
                if (File.Exists(Path.Combine(originalDataFile.FullName)))
                {
                    XmlDocument indexXmlFile = new XmlDocument();
                    // With no resolver, external DTDs or entities referenced by the document are
                    // not fetched while loading.
                    indexXmlFile.XmlResolver = null;

                    try
                    {
                        indexXmlFile.Load(Path.Combine(originalDataFile.FullName));

                        // Selects Table elements at any depth below any Media element, so tables
                        // from several Media sections are all examined.
                        foreach (XmlNode node in indexXmlFile.DocumentElement.SelectNodes(@"//Media//Table"))
                        {
                            // The chart-of-accounts URL must match exactly in lower case, while
                            // the other two only need to contain their file name. A Table without
                            // URL makes SelectSingleNode return null, and reading InnerText then
                            // throws, which ends the whole loop in the outer catch.
                            if ((node.SelectSingleNode("URL").InnerText??"").ToLower().Equals("fibu_konto.txt"))
                            {
                                XmlNode variableLengthNodes = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    // Positions count only children that have a Name element: a
                                    // child without one is skipped before i++, so the next named
                                    // child takes its place. Example: children with Name a, no
                                    // Name, and Name b map a to 0 and b to 1.
                                    int i = 0;
                                    foreach (XmlNode variableLengthNode in variableLengthNodes.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        // A child without Name makes SelectSingleNode return null;
                                        // the exception is caught and the child is left out of the
                                        // count.
                                        try { datenfeld.Feld = variableLengthNode.SelectSingleNode("Name").InnerText; }
                                        catch (Exception e) { continue; }

                                        // A repeated column name keeps its first position, but the
                                        // counter still advances, so later columns keep positions
                                        // that match their place in the line.
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A table without VariableLength throws on ChildNodes; it is
                                    // skipped and the next table is examined.
                                    continue;
                                }
                            }


                            // Contains lets a URL with a folder part or extra name part still
                            // match, for example data/fibu_belegzeile.txt.
                            if ((node.SelectSingleNode("URL").InnerText??"").ToLower().Contains("fibu_belegzeile.txt"))
                            {
                                XmlNode variableLengthNodes = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode variableLengthNode in variableLengthNodes.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = variableLengthNode.SelectSingleNode("Name").InnerText; }
                                        catch (Exception e) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }


                            // Balance columns are mapped the same way; a failure inside this table
                            // is ignored and the map keeps the names added before it.
                            if ((node.SelectSingleNode("URL").InnerText??"").ToLower().Contains("fibu_periodensaldo.txt"))
                            {
                                XmlNode variableLengthNodes = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode variableLengthNode in variableLengthNodes.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = variableLengthNode.SelectSingleNode("Name").InnerText; }
                                        catch (Exception e) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, i);
                                        }
                                        i++;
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
                        // A load or parse error shows this message. The maps are then emptied, so
                        // every reader in DatenEinlesen skips all its rows.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        thirdPartyProvidersImport.Dict_Kontenplan.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                    }
                }


                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // Clears only the local file list; the filled maps stay on
                // thirdPartyProvidersImport.
                filesEnum.Clear();
            }
        }

        /// <summary>
        /// Reads debtor master data: rows of kind "de" become Personenkonto records with converted
        /// number and address fields, added to ListeStammDebitoren and labelled in
        /// Dict_Beschriftungen. Numbers that cannot be converted are noted; a number outside the
        /// debtor range asks the user whether to go on or to stop the whole reader.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach separator aufsplitten
            int i = 0;
            foreach (var personen in ListeClientStamm)     //Loop through each string line
            {
                Personenkonto stammobj = new Personenkonto();   //neu starten

                // 1-based row counter passed to ErrorResult so the dialog can name the failing
                // row.
                i = i + 1;
                try
                {
                    int ix;

                    //Konto kann eine Zahl oder auch Buchstaben enthalten
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out ix))
                    {
                        // The kind column filters the rows; rows of other kinds are skipped, and
                        // without a kind column in the map no row is read at all.
                        if (personen[ix].Replace("\"", "").ToLower()  != "de") { continue; }

                        // Every debtor record carries the fiscal-year start as date and the new
                        // client number.
                        stammobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn; //0101
                        stammobj.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out ix))            //Personenkonto
                        {
                            // Quotes are stripped from the raw number before any prefix or
                            // conversion step.
                            stammobj.AltKonto = personen[ix].Replace("\"", "");

                            // The prefix is joined as text before the raw number, then the
                            // normalising step below may drop zeros in front, so prefix "1" and
                            // "0042" give "10042".
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                stammobj.AltKonto = faktoren.Praefix_Debitor + stammobj.AltKonto;
                            }

                            double x;
                            // Numeric numbers go through double, dropping leading zeros ("0042"
                            // becomes "42"); numbers with letters stay as written and reach the
                            // converter unchanged.
                            if (double.TryParse(stammobj.AltKonto, out x))
                            {
                                stammobj.AltKonto = x.ToString();
                            }

                            // Maps the old number into the new chart; KrWechselAktiv is passed on
                            // and decides inside the converter how numbers are treated.
                            stammobj.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammobj.AltKonto, faktoren.KrWechselAktiv);


                            double a;
                            // A non-numeric result counts as not convertible: without chart change
                            // the record is marked rejected and kept in the notice list, with
                            // chart change it is dropped without notice.
                            if (!double.TryParse(stammobj.KONTO, out a))
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    stammobj.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammobj);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true) { continue; }
                            }
                            else
                            {
                                // The multiplier widens the number: with
                                // Multiplikator_Personenkonten 10, 10001 becomes 100010. A factor
                                // of 1 or less leaves the number unchanged.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    stammobj.KONTO = Convert.ToString(Convert.ToInt64(stammobj.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }    //KontoNummer Multiplizieren


                                // The result must lie within Neu_Skr_Von_Debitoren to
                                // Neu_Skr_Bis_Debitoren inclusive; with a range of 10000 to 69999,
                                // 100010 is outside and opens the dialog.
                                if (Convert.ToInt64(stammobj.KONTO) < faktoren.Neu_Skr_Von_Debitoren
                                    || Convert.ToInt64(stammobj.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // OK lists the record as a notice and moves to the next row;
                                    // any other answer returns at once, keeping the rows read so
                                    // far and skipping the final sort.
                                    if (stammobj.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammobj);
                                        continue;
                                    }
                                    else return;
                                }
                            }
                        }
                        else
                        {
                            // Without a number column nothing can be stored, so the row is
                            // skipped.
                            continue;
                        }



                        // The name fills both short label and full name; a column missing from the
                        // map leaves its field unset.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out ix)) { stammobj.KURZBEZ = personen[ix].Replace("\"", ""); stammobj.BEZEICHNUNG = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name2", out ix)) { stammobj.BEZEICHNUNG2 = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_strasse", out ix)) { stammobj.STRASSE = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_plz", out ix)) { stammobj.PLZ = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ort", out ix)) { stammobj.ORT = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_landid", out ix)) 
                        { 
                            // Replace swaps every "DE" for "D", so "DE" becomes "D"; the raw value
                            // is kept as ISO code only when it has exactly two characters.
                            stammobj.LAND = personen[ix].Replace("\"", "").Replace("DE", "D");
                            if (personen[ix].Replace("\"", "").Length == 2) { stammobj.LandIsoCode = personen[ix].Replace("\"", ""); }
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_tel", out ix)) { stammobj.TELEFON1 = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_telefax", out ix)) { stammobj.TELEFAX = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ustidnr", out ix)) { stammobj.USTID = personen[ix].Replace("\"", ""); }

                        stammobj.TypKonto = "D";                            //Typkonto explizit für die Mandantendatenbank

                        // Only the first label per converted number is kept; a later creditor or
                        // ledger account with the same number cannot replace it.
                        if (!Dict_Beschriftungen.ContainsKey(stammobj.KONTO))
                        {
                            Dict_Beschriftungen.Add(stammobj.KONTO, stammobj.KURZBEZ);
                        }

                        // A record is added only after number, range and all address fields were
                        // handled without error.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammobj);
                    }
                }

                catch (Exception ex)
                {
                    // An exception in a row opens a dialog through ErrorResult: OK skips the row,
                    // any other answer ends the reader without sorting.
                    if (stammobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();


            try
            {
                // Sorts numerically by converted number; if any number is not a valid Int64, the
                // exception is swallowed and the list stays in read order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Same steps as Debitorenstamm for rows of kind "ke", filling ListeStammKreditoren and
        /// checking the creditor range instead of the debtor range.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach separator aufsplitten
            int i = 0;
            foreach (var personen in ListeClientStamm)     //Loop through each string line
            {
                Personenkonto stammobj = new Personenkonto();   //neu starten

                i = i + 1;
                try
                {
                    int ix;

                    //Konto kann eine Zahl oder auch Buchstaben enthalten
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out ix))
                    {
                        // Only rows of kind "ke" pass; every other kind is skipped before any
                        // field is read.
                        if (personen[ix].Replace("\"", "").ToLower()  != "ke") { continue; }

                        stammobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn; //0101
                        stammobj.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out ix))            //Personenkonto
                        {
                            stammobj.AltKonto = personen[ix].Replace("\"", "");

                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                stammobj.AltKonto = faktoren.Praefix_Kreditor + stammobj.AltKonto;
                            }

                            double x;
                            if (double.TryParse(stammobj.AltKonto, out x))
                            {
                                stammobj.AltKonto = x.ToString();
                            }

                            stammobj.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammobj.AltKonto, faktoren.KrWechselAktiv);

                            double a;
                            if (!double.TryParse(stammobj.KONTO, out a))                      //ist keine Zahl
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    stammobj.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammobj);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true) { continue; }
                            }
                            else
                            {
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    stammobj.KONTO = Convert.ToString(Convert.ToInt64(stammobj.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }    //KontoNummer Multiplizieren


                                // After multiplying, the number must lie within
                                // Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren inclusive.
                                if (Convert.ToInt64(stammobj.KONTO) < faktoren.Neu_Skr_Von_Kreditoren
                                    || Convert.ToInt64(stammobj.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    // Same choice as for debtors: OK notes the record and goes on,
                                    // any other answer ends the reader.
                                    if (stammobj.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammobj);
                                        continue;
                                    }
                                    else return;
                                }
                            }
                        }
                        else
                        {
                            continue;
                        }



                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out ix)) { stammobj.KURZBEZ = personen[ix].Replace("\"", ""); stammobj.BEZEICHNUNG = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name2", out ix)) { stammobj.BEZEICHNUNG2 = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_strasse", out ix)) { stammobj.STRASSE = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_plz", out ix)) { stammobj.PLZ = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ort", out ix)) { stammobj.ORT = personen[ix].Replace("\"", ""); }
                        
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_landid", out ix)) 
                        { 
                            stammobj.LAND = personen[ix].Replace("\"", "").Replace("DE", "D");
                            if (personen[ix].Replace("\"", "").Length == 2) { stammobj.LandIsoCode = personen[ix].Replace("\"", ""); }
                        }



                        
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_tel", out ix)) { stammobj.TELEFON1 = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_telefax", out ix)) { stammobj.TELEFAX = personen[ix].Replace("\"", ""); }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_ustidnr", out ix)) { stammobj.USTID = personen[ix].Replace("\"", ""); }

                        stammobj.TypKonto = "K";                            //Typkonto explizit für die Mandantendatenbank

                        if (!Dict_Beschriftungen.ContainsKey(stammobj.KONTO))
                        {
                            Dict_Beschriftungen.Add(stammobj.KONTO, stammobj.KURZBEZ);
                        }

                        // Creditors are read after debtors, so a creditor whose new number a
                        // debtor already labelled keeps the debtor's label in Dict_Beschriftungen.
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammobj);
                    }
                }

                catch (Exception ex)
                {
                    if (stammobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();

            try
            {
                // Same guarded numeric sort as for debtors; a non-numeric number leaves the read
                // order.
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads ledger accounts of kind "ko": converts each number, drops rejected or zero
        /// numbers, splits dotted numbers into main and sub-account, widens the number and stores
        /// it in ListeStammSachkonten with its label. No multiplier or range check applies here.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach seperator aufsplitten
            int i = 0;
            foreach (var personenkonto in ListeClientStamm)     //Loop through each string line
            {
                // A new sub-account object per row, filled only when the converted number contains
                // a dot.
                Sachkonto saldoobj = new Sachkonto();   //neu starten
                Unterkonto unterkonto = new Unterkonto();

                i = i + 1;
                try
                {
                    int ix;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_kontoart", out ix))
                    {
                        // Only rows of kind "ko" pass; debtor and creditor rows of the same file
                        // are skipped here.
                        if (personenkonto[ix].Replace("\"", "").ToLower()  != "ko") { continue; }

                        //Konto kann eine Zahl oder auch Buchstaben enthalten

                        saldoobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        saldoobj.MANDANT = faktoren.Mandant_Nummer_Neu;


                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_konto_left", out ix))
                        {
                            // Leading zeros of numeric numbers are dropped below, as for personal
                            // accounts.
                            saldoobj.AltKonto = personenkonto[ix].Replace("\"", "");
                            double x;
                            if (double.TryParse(saldoobj.AltKonto, out x))
                            {
                                saldoobj.AltKonto = x.ToString();
                            }

                            // Uses the ledger-account converter rather than the one for personal
                            // accounts.
                            saldoobj.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldoobj.AltKonto, faktoren.KrWechselAktiv);


                            double a;
                            // A non-numeric result follows the same rule as for personal accounts:
                            // noted without chart change, dropped with it.
                            if (!double.TryParse(saldoobj.KONTO, out a))
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    saldoobj.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(saldoobj);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true) { continue; }
                            }

                            else
                            {
                                // A converted number of exactly "0" is dropped without notice.
                                if (saldoobj.KONTO == "0")
                                {
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("c_name", out ix)) { saldoobj.KURZBEZ = personenkonto[ix].Replace("\"", ""); saldoobj.BEZEICHNUNG = personenkonto[ix].Replace("\"", ""); }

                        // A dot in the converted number marks a sub-account: "1200.01" yields main
                        // account 1200 and sub-account 01. The sub-account is created with the
                        // label, and the main account's labels are blanked; parts after a second
                        // dot are not used.
                        string[] unterkontoauteilung = saldoobj.KONTO.Split('.');
                        if (unterkontoauteilung.Length > 1)
                        {
                            saldoobj.KONTO = unterkontoauteilung[0];
                            // Converts the new client number to Int64, so a non-numeric client
                            // number throws into the row error handler.
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkontoauteilung[1], saldoobj.BEZEICHNUNG, unterkontoauteilung[0]);
                            saldoobj.KURZBEZ = "";
                            saldoobj.BEZEICHNUNG = "";
                        }

                        double k;

                        // A numeric main account is widened by Sachkonto_Nummern_Erweitern with
                        // the factors; a non-numeric one is noted without chart change and never
                        // stored.
                        if (double.TryParse(saldoobj.KONTO, out k))
                        {
                            saldoobj.Sachkonto_Nummern_Erweitern(saldoobj, faktoren);
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                saldoobj.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(saldoobj);
                            }
                            continue;
                        }

                        saldoobj.TypKonto = "S";                            //Typkonto explizit für die Mandantendatenbank

                        // Ledger accounts are read last, so their labels only fill numbers not
                        // already labelled by a debtor or creditor.
                        if (!Dict_Beschriftungen.ContainsKey(saldoobj.KONTO))
                        {
                            Dict_Beschriftungen.Add(saldoobj.KONTO, saldoobj.KURZBEZ);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(saldoobj);
                    }
                }

                catch (Exception ex)
                {
                    // Same OK-or-stop dialog per row as in the personal-account readers.
                    if (saldoobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();

            try
            {
                // Same guarded numeric sort as for the personal accounts.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Turns each line of the posting file into one Buchung on the account's new number, booked
        /// against a carry-forward account or the clearing account. Lines without account column,
        /// with a flagged account or with zero amount are skipped; rejected accounts are noted. The
        /// source counter-account is kept only in free fields.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach seperator aufsplitten
            int i = 0;

            foreach (var buchungszeile in ListeClientStamm)     //Loop through each string line
            {
                // New objects per line, so no value from the previous line carries over.
                Buchung buchungobj = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                i = i + 1;
                try
                {
                    // Every posting gets the new client number before any check can skip the line.
                    buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int ix;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("i_konto", out ix))
                    {
                        buchungobj.AltKonto = buchungszeile[ix].Replace("\"", "");

                        double n;
                        // Leading zeros are dropped for numeric accounts, so the skip check and
                        // the conversion see "1200" for "001200".
                        if (double.TryParse(buchungobj.AltKonto, out n))
                        {
                            buchungobj.AltKonto = n.ToString();
                        }

                        bool check = false;
                        double d;
                        // Numeric accounts are checked as Int64 text, others as written; a flagged
                        // account drops the whole line before any conversion.
                        if (double.TryParse(buchungobj.AltKonto, out d))
                        {
                            check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungobj.AltKonto).ToString()); //Konto wird skipt, falls Objekt auf true gesetzt wud 
                        }
                        else { check = kontenrahmen_Alt.SkipKonto_Check(buchungobj.AltKonto); }
                        if (check) { continue; }

                        // Ermitteln_Konto converts the number and may set Abgelehnt, filling the
                        // sub-account object along the way.
                        buchungobj.KONTO = buchungobj.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // A rejected account is listed as a notice and its line is not imported.
                        if (buchungobj.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungobj); continue; }
                    } else { continue; }

                    // The source counter-account is not posted: it is kept raw in BU_FREIESFELD1
                    // and converted in BU_FREIESFELD2, while GEGENKONTO is set further down.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("i_gegenkonto", out ix))
                    {
                        buchungobj.AltGegenkonto = buchungszeile[ix].Replace("\"", "");
                        buchungobj.BU_FREIESFELD1 = buchungobj.AltGegenkonto;
                        buchungobj.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungobj.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("si_periode", out ix))
                    {
                        //Wirtschaftsjahrmonat auf Gliederung Wirtschaftsjahr = 0 auf der Buchung 13.02.18
                        buchungobj.WjMonat = Convert.ToInt32(buchungszeile[ix].Replace("\"", string.Empty));
                        // BuchungsMonat turns the period number into a posting date; month and
                        // year of that date fill the calendar fields.
                        buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                        buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("d_beleg", out ix))
                    {
                        buchungobj.BELEGDATUM = buchungszeile[ix].Replace("\"", "");
                        // When a document date exists it is checked against the posting date and
                        // then replaces it, so WjMonat becomes the calendar month of the document
                        // date and overrides the period read above.
                        buchungobj.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungobj.BELEGDATUM), faktoren);
                        // Convert.ToDateTime and DateTime.Parse use the current culture; an
                        // unreadable date sends the line to the error handler.
                        buchungobj.BUCHUNGSDATUMTAG = buchungobj.BELEGDATUM;
                        buchungobj.WjMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month;
                        buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();

                    }
                    // The source document id becomes the document number unchanged apart from
                    // removed quotes.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_urbelegid", out ix)) { buchungobj.BELEGNR = buchungszeile[ix].Replace("\"", ""); }
                    // Semicolons in the posting text become hyphens, so the text holds no ';'.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_buchtext", out ix)) { buchungobj.BUCHUNGSTEXT = buchungszeile[ix].Replace("\"", "").Replace(";", "-"); }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("c_sollhabenkz", out ix))
                    {
                        // The flag is stored as given; only "h" in any case turns the amount
                        // negative below.
                        buchungobj.BetragVorzeichen = buchungszeile[ix].Replace("\"", "").Replace(";", "-"); //H ist Gutschriftsbuchung
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("eur_betrag", out ix))
                    {
                        if (!string.IsNullOrEmpty(buchungszeile[ix].Replace("\"", "")))
                        {
                            // Signed amount from the flag: 100 with "H" becomes -100 and goes to
                            // BetragHaben, 100 with "S" stays in BetragSoll. A negative source
                            // amount with "H" turns positive and is treated as debit.
                            buchungobj.BETRAG = Convert.ToDouble(buchungszeile[ix].Replace("\"", ""));

                            // Vorzeicheninformation auswerten 
                            if (buchungobj.BetragVorzeichen.ToLower().Equals("h"))
                            {
                                buchungobj.BETRAG *= -1;
                            }
                            // H ergibt immer einen negativen Betrag
                            if (buchungobj.BETRAG < 0)              //  H
                            {
                                buchungobj.BetragHaben = buchungobj.BETRAG;
                            }
                            else                                    // S
                            {
                                buchungobj.BetragSoll = buchungobj.BETRAG;
                            }
                        }
                    }

                    // Lines whose amount column is missing, empty or zero are dropped here.
                    if (buchungobj.BETRAG == 0) { continue; }

                    // Lines touching a carry-forward account, by new account or by raw
                    // counter-account, become key 7 postings with that account as counter-account;
                    // the three accounts are tested in the order ledger, debtor, creditor. A raw
                    // counter-account that is non-numeric text throws in Convert.ToInt64 and the
                    // line goes to the error handler.
                    if (Convert.ToInt64(buchungobj.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchungobj.AltGegenkonto) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchungobj.BUCHUNGSSL = "7";
                        buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                        buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else if (Convert.ToInt64(buchungobj.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchungobj.AltGegenkonto) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchungobj.BUCHUNGSSL = "7";
                        buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                        buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    }
                    else if (Convert.ToInt64(buchungobj.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchungobj.AltGegenkonto) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchungobj.BUCHUNGSSL = "7";
                        buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                        buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    }
                    else
                    {
                        // All other lines get key 4 and the clearing account as counter-account.
                        buchungobj.BUCHUNGSSL = "4";
                        buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();                   //Verrechnungskonto
                    }

                    // Each surviving source line yields exactly one posting in ListeBuchung.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                }
                catch (Exception ex)
                {
                    // Same OK-or-stop dialog per line; stopping keeps the postings added so far.
                    if (buchungobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();
        }


        /// <summary>
        /// Mode 1 counterpart of Buchungen: each balance row gives up to 25 postings on its
        /// account, one opening posting from eur_eroeff plus, for months 1 to 12, one for the debit
        /// and one for the credit total that is not zero. All use the clearing account except the
        /// opening posting, which uses the matching carry-forward account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach seperator aufsplitten
            int i = 0;
            foreach (var saldoliste in ListeClientStamm)     //Loop through each string line
            {
                Saldo saldoobj = new Saldo();               //neu starten
                Buchung buchungobj = new Buchung();
                Unterkonto unterkonto = new Unterkonto();


                i = i + 1;
                // Never changed below, so BUCHUNGSKREIS is 0 on every generated posting.
                int _unterkreiskreisnummer = 0;
                string umwandlung_fromAlt = string.Empty;
                string umwandlung_toNeu = string.Empty;
                string umwandlung_toUnterkontoKonto = string.Empty;

                try
                {
                    int ix;
                    // Account handling matches Buchungen: normalise, skip check, convert, note
                    // rejections.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("i_konto", out ix))
                    {
                        buchungobj.AltKonto = saldoliste[ix].Replace("\"", string.Empty);

                        double n;
                        if (double.TryParse(buchungobj.AltKonto, out n))
                        {
                            buchungobj.AltKonto = n.ToString();
                        }

                        bool check = false;
                        double d;
                        if (double.TryParse(buchungobj.AltKonto, out d))
                        {
                            check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungobj.AltKonto).ToString()); //Konto wird skipt, falls Objekt auf true gesetzt wud 
                        }
                        else { check = kontenrahmen_Alt.SkipKonto_Check(buchungobj.AltKonto); }
                        if (check) { continue; }

                        buchungobj.KONTO = buchungobj.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        // A rejected account is noted and none of its 25 possible postings is
                        // built.
                        if (buchungobj.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungobj); continue; }

                        // wegen Unterkontenkonvertierung
                        umwandlung_fromAlt = buchungobj.AltKonto;
                        // New number and sub-account are kept here because every generated posting
                        // below is a new object that copies them.
                        umwandlung_toNeu = buchungobj.KONTO;
                        umwandlung_toUnterkontoKonto = buchungobj.UKONTO_KONTO;

                        //Saldovortragskonten werden nicht übernommen
                        if (buchungobj.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchungobj.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchungobj.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            // Rows of the three carry-forward accounts are skipped entirely; no
                            // posting is generated for them.
                            continue;
                        }
                    }
                    else { continue; }

                    // eur_eroeff is the signed opening balance; a negative value is also stored as
                    // positive EbHaben, others as EbSoll. Only EbSaldo itself feeds the opening
                    // posting below.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_eroeff", out ix))
                    {
                        saldoobj.EbSaldo = Convert.ToDouble(saldoliste[ix].Replace("\"", ""));           //Anfangsbestand Soll  oder  Haben einstellen

                        if (saldoobj.EbSaldo < 0)  //hier steht ein negativer Betrag
                        {
                            saldoobj.EbHaben = saldoobj.EbSaldo * -1;
                        }
                        else
                        {
                            saldoobj.EbSoll = saldoobj.EbSaldo;
                        }
                    }

                    // eur_soll_1 - eur_haben_13 in den Bilanzkonto
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_1", out ix)) { saldoobj.Soll01 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    // Every monthly total is read as it stands; a column missing from the map
                    // leaves its month at 0 and yields no posting.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_2", out ix)) { saldoobj.Soll02 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_3", out ix)) { saldoobj.Soll03 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_4", out ix)) { saldoobj.Soll04 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_5", out ix)) { saldoobj.Soll05 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_6", out ix)) { saldoobj.Soll06 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_7", out ix)) { saldoobj.Soll07 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_8", out ix)) { saldoobj.Soll08 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_9", out ix)) { saldoobj.Soll09 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_10", out ix)) { saldoobj.Soll10 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_11", out ix)) { saldoobj.Soll11 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_12", out ix)) { saldoobj.Soll12 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_13", out ix)) { saldoobj.Soll13 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }//  Abschlußbuchungen in Periode 12 aufaddieren
                    // Period 13 is folded into month 12: debit 400 in period 12 and 50 in period
                    // 13 give 450, and period 13 gets no posting of its own.
                    saldoobj.Soll12 += saldoobj.Soll13;
                    saldoobj.Soll13 = 0;


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_1", out ix)) { saldoobj.Haben01 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_2", out ix)) { saldoobj.Haben02 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_3", out ix)) { saldoobj.Haben03 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_4", out ix)) { saldoobj.Haben04 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_5", out ix)) { saldoobj.Haben05 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_6", out ix)) { saldoobj.Haben06 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_7", out ix)) { saldoobj.Haben07 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_8", out ix)) { saldoobj.Haben08 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_9", out ix)) { saldoobj.Haben09 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_10", out ix)) { saldoobj.Haben10 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_11", out ix)) { saldoobj.Haben11 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_12", out ix)) { saldoobj.Haben12 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_13", out ix)) { saldoobj.Haben13 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }  // Abschlußbuchungen in Periode 12 aufaddieren
                    // The credit side is folded the same way before postings are built.
                    saldoobj.Haben12 += saldoobj.Haben13;
                    saldoobj.Haben13 = 0;


                    // Set for every row that reaches this point, because rows without a converted
                    // account were skipped above.
                    if (!string.IsNullOrEmpty(umwandlung_toNeu))
                    {
                        // Opening balance posted in month 1 with key 7 and the signed balance as
                        // amount.
                        if (saldoobj.EbSaldo != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "7";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            // Counter-account chosen from the raw number times the multipliers:
                            // raw 1200, factor 1 and Neu_Skr_Bis_Sachkonten 9999 give the ledger
                            // carry-forward account; raw 10001 inside a debtor range 10000 to
                            // 69999 gives the debtor one; anything else the creditor one. A
                            // non-numeric raw number throws into the error handler.
                            if (Convert.ToInt64(buchungobj.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();                    // 12.06.17
                            }
                            else if (Convert.ToInt64(buchungobj.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                                 && Convert.ToInt64(buchungobj.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();                   // 12.06.17
                            }
                            else            //Kreditoren
                            {
                                buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            //Initialwert der Monatssumme
                            buchungobj.BETRAG = saldoobj.EbSaldo;
                            // Periode 1                                                                                                                            
                            buchungobj.WjMonat = 1;
                            // Month 1 of the fiscal year becomes a date through BuchungsMonat; the
                            // document date is set to that same date.
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            // Document number is the new account plus month, such as "1200_1";
                            // opening, debit and credit postings of the same month share it.
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Debit total for month 1 posted as a positive amount against the clearing
                        // account.
                        if (saldoobj.Soll01 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll01;
                            //Initialwert der Monatssumme
                            // Periode 1
                            buchungobj.WjMonat = 1;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Credit totals are negated, so Haben01 250 becomes -250 and the sign
                        // carries the side, as in Buchungen.
                        if (saldoobj.Haben01 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben01 * -1;
                            //Initialwert der Monatssumme
                            // Periode 1
                            buchungobj.WjMonat = 1;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Months 2 to 12 repeat the same pair of blocks; only the month number and
                        // the source field change.
                        if (saldoobj.Soll02 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll02;
                            //Initialwert der Monatssumme
                            // Periode 2
                            buchungobj.WjMonat = 2;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Debit and credit of one month give two separate postings, never one
                        // netted posting.
                        if (saldoobj.Haben02 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben02 * -1;
                            //Initialwert der Monatssumme
                            // Periode 2
                            buchungobj.WjMonat = 2;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // The calendar month and year come from the date BuchungsMonat returns for
                        // period 3, not from WjMonat directly.
                        if (saldoobj.Soll03 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll03;
                            //Initialwert der Monatssumme
                            // Periode 3
                            buchungobj.WjMonat = 3;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Credit for month 3, built like every other credit block with the negated
                        // total.
                        if (saldoobj.Haben03 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben03 * -1;
                            //Initialwert der Monatssumme
                            // Periode 3
                            buchungobj.WjMonat = 3;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // A negative debit total from the source is posted as it stands; a
                        // negative credit total turns positive through the negation.
                        if (saldoobj.Soll04 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll04;
                            //Initialwert der Monatssumme
                            // Periode 4
                            buchungobj.WjMonat = 4;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben04 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben04 * -1;
                            //Initialwert der Monatssumme
                            // Periode 4
                            buchungobj.WjMonat = 4;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // The sub-account from the account conversion is copied onto each
                        // generated posting, month 5 included.
                        if (saldoobj.Soll05 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll05;
                            //Initialwert der Monatssumme
                            // Periode 5
                            buchungobj.WjMonat = 5;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben05 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben05 * -1;
                            //Initialwert der Monatssumme
                            // Periode 5
                            buchungobj.WjMonat = 5;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // BELEGNR uses the new account number, so the month 6 postings of account
                        // 1200 carry "1200_6".
                        if (saldoobj.Soll06 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll06;
                            //Initialwert der Monatssumme
                            // Periode 6
                            buchungobj.WjMonat = 6;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben06 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben06 * -1;
                            //Initialwert der Monatssumme
                            // Periode 6
                            buchungobj.WjMonat = 6;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Postings join ListeBuchung in order: opening first, then per month the
                        // debit before the credit.
                        if (saldoobj.Soll07 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll07;
                            //Initialwert der Monatssumme
                            // Periode 7
                            buchungobj.WjMonat = 7;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben07 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben07 * -1;
                            //Initialwert der Monatssumme
                            // Periode 7
                            buchungobj.WjMonat = 7;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Amounts are taken exactly as read; no rounding is applied to the monthly
                        // postings.
                        if (saldoobj.Soll08 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll08;
                            //Initialwert der Monatssumme
                            // Periode 8
                            buchungobj.WjMonat = 8;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben08 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben08 * -1;
                            //Initialwert der Monatssumme
                            // Periode 8
                            buchungobj.WjMonat = 8;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // AltKonto keeps the normalised raw number on every posting so each line
                        // can be traced to its source row.
                        if (saldoobj.Soll09 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll09;
                            //Initialwert der Monatssumme
                            // Periode 9
                            buchungobj.WjMonat = 9;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben09 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben09 * -1;
                            //Initialwert der Monatssumme
                            // Periode 9
                            buchungobj.WjMonat = 9;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Two-digit months give document numbers such as "1200_10".
                        if (saldoobj.Soll10 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll10;
                            //Initialwert der Monatssumme
                            // Periode 10
                            buchungobj.WjMonat = 10;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben10 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben10 * -1;
                            //Initialwert der Monatssumme
                            // Periode 10
                            buchungobj.WjMonat = 10;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Month 11 follows the same pattern with Soll11 as amount.
                        if (saldoobj.Soll11 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll11;
                            //Initialwert der Monatssumme
                            // Periode 11
                            buchungobj.WjMonat = 11;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        if (saldoobj.Haben11 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben11 * -1;
                            //Initialwert der Monatssumme
                            // Periode 11
                            buchungobj.WjMonat = 11;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Month 12 debit already holds the period 13 debit added above.
                        if (saldoobj.Soll12 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Soll12;
                            //Initialwert der Monatssumme
                            // Periode 12
                            buchungobj.WjMonat = 12;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }

                        // Month 12 credit likewise holds the period 13 credit, negated like the
                        // others.
                        if (saldoobj.Haben12 != 0)
                        {
                            buchungobj = new Buchung();
                            unterkonto = new Unterkonto();
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = _unterkreiskreisnummer;
                            buchungobj.BUCHUNGSSL = "4";
                            buchungobj.AltKonto = umwandlung_fromAlt;
                            buchungobj.KONTO = umwandlung_toNeu;
                            buchungobj.UKONTO_KONTO = umwandlung_toUnterkontoKonto;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungobj.BETRAG = saldoobj.Haben12 * -1;
                            //Initialwert der Monatssumme
                            // Periode 12
                            buchungobj.WjMonat = 12;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungobj.WjMonat)).ToShortDateString();
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.BELEGDATUM = buchungobj.BUCHUNGSDATUMTAG;
                            buchungobj.BELEGNR = buchungobj.KONTO + "_" + buchungobj.WjMonat.ToString();
                            buchungobj.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            // so hier nun die ganze Liste

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A row failure, such as an unreadable amount, goes to the OK-or-stop dialog;
                    // postings already added for that row stay in ListeBuchung.
                    if (buchungobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();
        }

        /// <summary>
        /// Reads period balances into one balance record per row, computes yearly debit and credit
        /// totals and closing balance, files each record as ledger, debtor or creditor by its new
        /// number, and in mode 0 adds one opening carry-forward posting per account with a non-zero
        /// opening balance.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeClientStamm = Faktoren.PrepareData(path, new string[] { ";" }, encoding);   //nach seperator aufsplitten
            int i = 0;
            foreach (var saldoliste in ListeClientStamm)     //Loop through each string line
            {
                Saldo saldoobj = new Saldo();               //neu starten
                Buchung buchungobj = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                i = i + 1;
                try
                {
                    // Balance records are dated at fiscal-year end and carry the clearing account
                    // as counter-account.
                    saldoobj.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    //Gegenkonto für Zeile zum Sachkonto SKR am Jahresanfang
                    saldoobj.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldoobj.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int ix;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("i_konto", out ix))
                    {
                        saldoobj.AltKonto = saldoliste[ix].Replace("\"", "");

                        // The raw number goes through Int64 first, dropping leading zeros;
                        // non-numeric text throws and the row goes to the error handler. No skip
                        // check is made at this point, so flagged accounts still get a balance
                        // record.
                        saldoobj.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldoobj.AltKonto).ToString(), faktoren.KrWechselAktiv);

                        // Only the main account before a dot is kept, so balances of sub-accounts
                        // appear as separate records under their main number.
                        string[] umwandlung_kppte = saldoobj.KONTO.Split('.');
                        // bei Unterkonten
                        if (umwandlung_kppte.Length > 1)
                        {
                            saldoobj.KONTO = umwandlung_kppte[0];
                        }

                        // Widens the number using the raw number and the factors; the main part is
                        // passed as Int64, so a non-numeric main part throws.
                        saldoobj.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldoobj.KONTO), saldoobj.AltKonto, faktoren);              //Konto mit Anzahl der alt Kontostellen integrieren
                    }
                    else
                    {
                        continue;
                    }


                    #region Saldenliste
                    ////SALDENLISTE
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_eroeff", out ix))
                    {
                        // Opening balance split into debit or credit side as in
                        // Buchungen_Saldenliste.
                        saldoobj.EbSaldo = Convert.ToDouble(saldoliste[ix].Replace("\"", ""));           //Anfangsbestand Soll  oder  Haben einstellen

                        if (saldoobj.EbSaldo < 0)  //hier steht ein negativer Betrag
                        {
                            saldoobj.EbHaben = saldoobj.EbSaldo * -1;
                        }
                        else
                        {
                            saldoobj.EbSoll = saldoobj.EbSaldo;
                        }
                    }

                    // eur_soll_1 - eur_haben_13 in den Bilanzkonto
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_1", out ix)) { saldoobj.Soll01 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_2", out ix)) { saldoobj.Soll02 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_3", out ix)) { saldoobj.Soll03 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_4", out ix)) { saldoobj.Soll04 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_5", out ix)) { saldoobj.Soll05 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_6", out ix)) { saldoobj.Soll06 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_7", out ix)) { saldoobj.Soll07 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_8", out ix)) { saldoobj.Soll08 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_9", out ix)) { saldoobj.Soll09 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_10", out ix)) { saldoobj.Soll10 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_11", out ix)) { saldoobj.Soll11 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_12", out ix)) { saldoobj.Soll12 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_soll_13", out ix)) { saldoobj.Soll13 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    //  Abschlußbuchungen in Periode 12 aufaddieren
                    saldoobj.Soll12 += saldoobj.Soll13;
                    // Period 13 is merged into month 12 before the yearly totals are built.
                    saldoobj.Soll13 = 0;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_1", out ix)) { saldoobj.Haben01 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_2", out ix)) { saldoobj.Haben02 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_3", out ix)) { saldoobj.Haben03 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_4", out ix)) { saldoobj.Haben04 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_5", out ix)) { saldoobj.Haben05 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_6", out ix)) { saldoobj.Haben06 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_7", out ix)) { saldoobj.Haben07 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_8", out ix)) { saldoobj.Haben08 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_9", out ix)) { saldoobj.Haben09 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_10", out ix)) { saldoobj.Haben10 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_11", out ix)) { saldoobj.Haben11 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_12", out ix)) { saldoobj.Haben12 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("eur_haben_13", out ix)) { saldoobj.Haben13 = Convert.ToDouble(saldoliste[ix].Replace("\"", "")); }
                    // Abschlußbuchungen in Periode 12 aufaddieren
                    saldoobj.Haben12 += saldoobj.Haben13;
                    saldoobj.Haben13 = 0;

                    // Jahresverkehrszahlen, Jahresbewegung und Endsaldo
                    saldoobj.JvkzSoll = Math.Round(saldoobj.Soll01 + saldoobj.Soll02 + saldoobj.Soll03 + saldoobj.Soll04 + saldoobj.Soll05 + saldoobj.Soll06 + saldoobj.Soll07 + saldoobj.Soll08 + saldoobj.Soll09 + saldoobj.Soll10 + saldoobj.Soll11 + saldoobj.Soll12, 2);
                    // Example: opening 1000, debits for the year 300, credits 500 give JvkzSoll
                    // 300, JvkZHaben 500, JahrBewegung -200 and EndSaldo 800. Each step is rounded
                    // to two decimals, and month 13 is already part of month 12.
                    saldoobj.JvkZHaben = Math.Round(saldoobj.Haben01 + saldoobj.Haben02 + saldoobj.Haben03 + saldoobj.Haben04 + saldoobj.Haben05 + saldoobj.Haben06 + saldoobj.Haben07 + saldoobj.Haben08 + saldoobj.Haben09 + saldoobj.Haben10 + saldoobj.Haben11 + saldoobj.Haben12, 2);
                    saldoobj.JahrBewegung = Math.Round(saldoobj.JvkzSoll - saldoobj.JvkZHaben, 2);
                    saldoobj.EndSaldo = Math.Round(saldoobj.EbSaldo + saldoobj.JahrBewegung, 2);

                    // The label comes from master data read earlier in the same run; accounts
                    // without a master row stay unlabelled.
                    if (Dict_Beschriftungen.ContainsKey(saldoobj.KONTO))
                    {
                        saldoobj.BEZEICHNUNG = Dict_Beschriftungen[saldoobj.KONTO];
                    }

                    // Type by new number: below Neu_Skr_Von_Debitoren is ledger; above
                    // Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren is debtor; all else
                    // creditor. With ledger up to 9999, debtors from 10000 and creditors from
                    // 70000, 4400 is ledger, 12000 debtor, 70001 creditor. The record joins its
                    // list before any posting is tried.
                    if (Convert.ToInt64(saldoobj.KONTO) < faktoren.Neu_Skr_Von_Debitoren)               //Sachkonten
                    {
                        saldoobj.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldoobj);

                        // Opening carry-forward postings are made here only in mode 0; in mode 1
                        // Buchungen_Saldenliste already creates them.
                        if (saldoobj.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = 0;
                            buchungobj.SortNumber = "Saldovortrag " + i;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            // WjMonat takes the calendar month of Wj_Beginn, so a year beginning
                            // in July gives 7.
                            buchungobj.WjMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month;
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.AltKonto = saldoobj.AltKonto;

                            double n;
                            if (double.TryParse(buchungobj.AltKonto, out n))
                            {
                                buchungobj.AltKonto = n.ToString();
                            }

                            bool check = false;
                            double d;
                            if (double.TryParse(buchungobj.AltKonto, out d))
                            {
                                check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungobj.AltKonto).ToString()); //Konto wird skipt, falls Objekt auf true gesetzt wud 
                            }
                            else { check = kontenrahmen_Alt.SkipKonto_Check(buchungobj.AltKonto); }
                            // A flagged account gets no carry-forward posting, but its balance
                            // record was already added above.
                            if (check) { continue; }

                            // Ermitteln_Konto runs for its rejection rules; the posted account is
                            // taken from the balance record right after.
                            buchungobj.KONTO = buchungobj.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchungobj.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungobj); continue; }

                            // Replaces the account from Ermitteln_Konto with the balance record's
                            // number, so ledger postings match their balance entry.
                            buchungobj.KONTO = saldoobj.KONTO;
                            buchungobj.BETRAG = saldoobj.EbSaldo;
                            if (buchungobj.BETRAG == 0) { continue; }

                            buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                            buchungobj.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungobj.BELEGNR = "Saldovortrag " + i;
                            // Ledger balances carry forward against Neu_Skr_Sv_Sach with key 7 at
                            // the fiscal-year start.
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchungobj.BUCHUNGSSL = "7";
                            buchungobj.BUCHUNGSTEXT = "Saldovortrag";
                            buchungobj.TypKonto = "S";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }
                    }
                    else if (Convert.ToInt64(saldoobj.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldoobj.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)     //Debitoren
                    {
                        // Debtor balances go to their own list regardless of whether a posting
                        // follows.
                        saldoobj.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldoobj);

                        if (saldoobj.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = 0;
                            buchungobj.SortNumber = "Saldovortrag " + i;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungobj.WjMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month;
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            // For debtors the raw number is normalised through Int64, and no skip
                            // or rejection check is made; the new number from the balance record
                            // is used directly.
                            buchungobj.AltKonto = Convert.ToInt64(saldoobj.AltKonto).ToString();
                            buchungobj.KONTO = saldoobj.KONTO;
                            buchungobj.BETRAG = saldoobj.EbSaldo;
                            if (buchungobj.BETRAG == 0) { continue; }

                            buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                            buchungobj.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungobj.BELEGNR = "Saldovortrag " + i;
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchungobj.BUCHUNGSSL = "7";
                            buchungobj.BUCHUNGSTEXT = "Saldovortrag";
                            buchungobj.TypKonto = "D";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }
                    }
                    else                //Kreditoren
                    {
                        // Final else: every number not caught by the two ranges above is treated
                        // as creditor.
                        saldoobj.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldoobj);

                        if (saldoobj.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            buchungobj.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungobj.BUCHUNGSKREIS = 0;
                            buchungobj.SortNumber = "Saldovortrag " + i;
                            buchungobj.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungobj.WjMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month;
                            buchungobj.KaldenderJahrMonat = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungobj.KaldenderJahrJahr = DateTime.Parse(buchungobj.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungobj.AltKonto = Convert.ToInt64(saldoobj.AltKonto).ToString();
                            buchungobj.KONTO = saldoobj.KONTO;
                            buchungobj.BETRAG = saldoobj.EbSaldo;
                            if (buchungobj.BETRAG == 0) { continue; }

                            buchungobj.BetragSaldovortrag = buchungobj.BETRAG;
                            buchungobj.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungobj.BELEGNR = "Saldovortrag " + i;
                            // Creditor balances carry forward against Neu_Skr_Sv_Kred with key 7.
                            buchungobj.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchungobj.BUCHUNGSSL = "7";
                            buchungobj.BUCHUNGSTEXT = "Saldovortrag";
                            buchungobj.TypKonto = "K";

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungobj);
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Row errors go through the OK-or-stop dialog; stopping skips the sorting
                    // below.
                    if (saldoobj.ErrorResult(ex, i).ToString() == "OK") continue;
                    else return;
                }
            }

            ListeClientStamm.Clear();

            //Bereich Sortieren
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // No guard is needed here: every KONTO in these lists already passed Convert.ToInt64
            // when its type was chosen.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
    }
}
