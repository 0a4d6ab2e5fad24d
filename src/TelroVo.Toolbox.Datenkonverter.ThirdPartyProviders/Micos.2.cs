/*
 * Turns one accounting export, made of semicolon-separated text tables plus an index.xml that
 * describes them, into client, account and posting data for the converter. CanConvert accepts a
 * file set only when four required files are present. MandantenstammAusWirtschaftsjahr builds one
 * client record from index.xml and the ledger-account labels. DatenEinlesen then builds column
 * maps from index.xml and reads ledger accounts, person accounts, posting headers and postings, in
 * that order. The person-account pass fills the skip-account list and the header pass fills
 * Dict_BuchungKopf, and the postings pass relies on both; most remaining members are fixed
 * settings read by the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.Xml;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The instance keeps two lookups between calls. Dict_BuchungKopf is replaced on each header
    /// read, but Dict_Beschriftungen only grows. When one instance reads several imports, labels
    /// from earlier runs stay, and an earlier label for the same account takes precedence.
    /// </summary>
    public class Micos : IThirdPartyProvider
    {
        #region Variable
        /// <summary>
        /// Maps a converted ledger account number to its short label and is filled only in
        /// Sachkonten. For a main account split off a "konto.sub" number, the stored label is an
        /// empty string.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Maps a BuchId to the header row read from the posting-header table. Buchungen looks each
        /// detail row up here to take its document data, booking date, posting type and
        /// opening-balance flag.
        /// </summary>
        private Dictionary<string, Buchung> Dict_BuchungKopf = new Dictionary<string, Buchung>();

        /// <summary>
        /// Windows-1252 is used for all text tables read by this class.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        #endregion

        #region Aufbereitungsart
        /// <summary>
        /// Constant identifier handed to the caller; it does not depend on the export or on any
        /// setting.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "9090";
            }
        }
        #endregion

        #region Chk Druckerstrecken
        public bool Automatically { get; set; }
        #endregion

        #region Checkbox Aufbereitung_Enabled
        public bool cbx_Aufbereitung_Enabled { get; set; }
        #endregion

        #region Buchungskreisverwaltung
        public bool Buchungskreisverwaltung { get; set; }
        #endregion

        #region Controlling_Verwaltung
        /// <summary>
        /// The getters from here on return constants. Apart from the settable properties above,
        /// this provider's switches and default checkbox states cannot be changed through this
        /// class.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }
        #endregion

        #region Steuerschluessel_Verwaltung
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        #endregion

        #region Checkbox Anlagenbuchhaltung_Enabled
        /// <summary>
        /// Asset accounting is reported both disabled and unchecked, so this area stays off for
        /// this export.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        #endregion

        #region Checkbox Anlagenbuchhaltung_Checked
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        #endregion

        #region Checkbox Buchungen_Enabled
        /// <summary>
        /// Postings are offered and preselected; DatenEinlesen reads both the posting and the
        /// posting-header table only when Chk_Buchungen is set.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        #endregion

        #region Checkbox Buchungen_Checked
        public bool chk_Buchungen_Checked { get { return true; } }
        #endregion

        #region Checkbox Debitoren_Enabled
        public bool chk_Debitoren_Enabled { get { return true; } }
        #endregion

        #region Checkbox Debitoren_Checked
        public bool chk_Debitoren_Checked { get { return true; } }
        #endregion

        #region Checkbox Finanzbuchhaltung_Enabled
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        #endregion

        #region Checkbox Finanzbuchhaltung_Checked
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        #endregion

        #region Checkbox Kreditoren_Enabled
        public bool chk_Kreditoren_Enabled { get { return true; } }
        #endregion

        #region Checkbox Kreditoren_Checked
        public bool chk_Kreditoren_Checked { get { return true; } }
        #endregion

        #region Checkbox Mandant_Enabled
        /// <summary>
        /// The client area is reported as preselected while not enabled.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        #endregion

        #region Checkbox Mandant_Checked
        public bool chk_Mandant_Checked { get { return true; } }
        #endregion

        #region Checkbox OpListen_Enabled
        /// <summary>
        /// Open-item lists are reported disabled and unchecked.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        #endregion

        #region Checkbox OpListen_Checked
        public bool chk_OpListen_Checked { get { return false; } }
        #endregion

        #region Checkbox Sachkonten_Enabled
        public bool chk_Sachkonten_Enabled { get { return true; } }
        #endregion

        #region Checkbox Sachkonten_Checked
        public bool chk_Sachkonten_Checked { get { return true; } }
        #endregion

        #region Checkbox SaldenListen_Enabled
        /// <summary>
        /// Balance lists are offered and preselected; CanConvert requires the balance file, and
        /// DatenfelderErmitteln builds a column map for it.
        /// </summary>
        public bool chk_SaldenListen_Enabled { get { return true; } }
        #endregion

        #region Checkbox SaldenListen_Checked
        public bool chk_SaldenListen_Checked { get { return true; } }
        #endregion

        #region Dokumente_Aufbereiten
        /// <summary>
        /// No document preparation is offered for this export.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        #endregion

        #region FreieFelder
        public bool FreieFelder { get { return true; } }
        #endregion

        #region KontenPruefung
        public bool skipKonten_Standard { get { return false; } }
        #endregion


        // Lohnarten - BWA
        #region Praefix BWA - Lohnarten - Reiter
        public bool Praefix_Freischalten { get { return false; } }
        #endregion

        #region Praefix BWA - Lohnarten - Rad_Ersetzen_Checked
        /// <summary>
        /// All prefix options report false and both prefix values report 0, so no replace or
        /// prepend prefix is configured for customer or supplier accounts.
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        #endregion

        #region Praefix BWA - Lohnarten - Rad_Voranstellen_Checked
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        #endregion

        #region Praefix BWA - Lohnarten - Rad_Ersetzen_Enabled
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        #endregion

        #region Praefix BWA - Lohnarten - Rad_Voranstellen_Enabled
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        #endregion

        #region Praefix BWA - Lohnarten - txt_Debitoren
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        #endregion

        #region Praefix BWA - Lohnarten - txt_Kreditoren
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        #endregion

        #region NameDerKlasse
        /// <summary>
        /// Micos does not override ToString, so this returns the full type name,
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Micos". Callers in this class keep
        /// only the part after the last dot, "Micos", as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }
        #endregion

        #region CanConvert
        /// <summary>
        /// Accepts the export only when bookings, ledger accounts, account balances and index.xml
        /// are all present. File names are compared case-insensitively, and the folder is ignored.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Kept in lower case because each found name is lower-cased before the comparison, so
            // a file called "FIBU_Buchungen.TXT" still matches.
            var buchungen = "fibu_buchungen.txt";
            var sachkonten = "fibu_sachkonten.txt";
            var salden = "fibu_kontensalden.txt";
            var index = "index.xml";

            bool boolean_buchungen = false;
            bool boolean_sachkonten = false;
            bool boolean_saldenliste = false;
            bool boolean_xml = false;

            // Each file sets at most one flag and then moves on. Unknown files are ignored,
            // duplicates only set the same flag again, and an empty list returns false.
            foreach (string file in FremdanbieterInfos)
            {
                // FileInfo is used only to take the name part of the path; the file itself is not
                // opened here.
                FileInfo f = new FileInfo(file);

                if (f.Name.ToLower().Equals(buchungen))
                {
                    boolean_buchungen = true;
                    continue;
                }

                if (f.Name.ToLower().Equals(sachkonten))
                {
                    boolean_sachkonten = true;
                    continue;
                }

                if (f.Name.ToLower().Equals(salden))
                {
                    boolean_saldenliste = true;
                    continue;
                }

                if (f.Name.ToLower().Equals(index))
                {
                    boolean_xml = true;
                    continue;
                }
            }
            // The person-account and posting-header files are not required here, even though
            // DatenEinlesen reads them when they are present.
            return boolean_buchungen && boolean_saldenliste && boolean_sachkonten && boolean_xml;
        }
        #endregion

        #region EmbeddedProvier
        /// <summary>
        /// Returns a new single-entry list on each call, holding the provider name that SetControls
        /// compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Micos" };
        }
        #endregion

        #region SetControls
        /// <summary>
        /// True only when ProviderName equals "Micos" exactly. The == comparison is ordinal and
        /// case-sensitive, so "micos" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Result = false;
            EmbeddedProvider();
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Result = true;
                    break;
                }
            }
            return Result;
        }
        #endregion

        #region MandantenstammAusWirtschaftsjahr
        // überprüfung der dateien - alle notwendigen werden gelesen

        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse is used only for the manual detection step and for its error answer.
            Analyse Analyse = new Analyse();
            // Each return below hands back this list with exactly one entry, the shared
            // MandantenstammFakoren record, whether the checks succeeded or not.
            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            FileInfo fi;
            // One record is filled step by step: the result flag, then name and place from
            // index.xml, then key accounts from the ledger table, and finally any saved client
            // values.
            Mandantenstamm MandantenstammFakoren = new Mandantenstamm();

            // The comparison is exact and case-sensitive, so any other value, such as "Manuell",
            // takes the automatic branch.
            if (ErkennungArt == "manuell")
            {
                // Manual detection may set Result to false. Then an OK answer to the error dialog
                // returns an entry with an empty client number, while any other answer still
                // continues with the checks below.
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MandantenstammFakoren);
            }
            else
            {
                // Automatic detection starts out valid, so the export checks below run.
                MandantenstammFakoren.Result = true;
            }

            if (!MandantenstammFakoren.Result)
            {
                if (Analyse.ErrorResult(ProviderName).ToString().Equals("OK"))
                {
                    MandantenstammFakoren.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(MandantenstammFakoren);
                    return ListeMandantenstamm;
                }
            }

            // Result can still be false here when the manual check failed and the answer was not
            // OK. The export checks are then skipped, and only the saved-file step at the end
            // runs.
            if (MandantenstammFakoren.Result)
            {
                List<string> FilesJahre = new List<string>();
                // The bookings file marks the client folder, and its parent directory is where
                // index.xml is searched next. This search is outside any try, so a missing
                // PathZeitraum throws to the caller.
                FilesJahre = Directory.EnumerateFiles(PathZeitraum, "fibu_buchungen.txt".ToLower(), SearchOption.AllDirectories).ToList();

                // Exactly one bookings file is allowed below the period path. More than one is
                // reported as several fiscal years and returns a result with Result false.
                if (FilesJahre.Count > 1)
                {
                    // The notice receives the number of bookings files found and the short
                    // provider name "Micos".
                    MandantenstammFakoren.Error_AnzahlJahre_Result(FilesJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    FilesJahre.Clear();
                    MandantenstammFakoren.Mandantennummer = string.Empty;
                    MandantenstammFakoren.Result = false;
                    ListeMandantenstamm.Add(MandantenstammFakoren);
                    return ListeMandantenstamm;
                }

                List<string> ListeTempMandant = new List<string>();
                List<string> ListeStammdaten = new List<string>();
                try
                {
                    // Assumes at least one bookings file exists. An empty list throws here, is
                    // shown in a message box, and processing continues without client data.
                    DirectoryInfo diMandant = new DirectoryInfo(FilesJahre[0].ToString());
                    // The bookings file path is wrapped as a directory only to reach its parent,
                    // which is the folder that contains the file.
                    DirectoryInfo diM = diMandant.Parent;
                    string m = string.Empty;
                    // If that folder does not exist, m stays empty. The enumeration below then
                    // throws, and the catch shows the message.
                    if (diM.Exists)
                    {
                        m = diM.FullName;
                    }

                
                    // The exact file name is searched in that one folder only, so at most one
                    // index.xml is read.
                    foreach (string item in Directory.EnumerateFiles(m, "index.xml", SearchOption.TopDirectoryOnly))
                    {
                        fi = new FileInfo(item);
                        string fofi = fi.Directory.Name;

                        List<string> dataSupplier = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        // With XmlResolver set to null, loading does not resolve external DTDs or
                        // entities.
                        doc.XmlResolver = null;
                        doc.Load(fi.FullName);
                        // Matches DataSupplier elements at any depth below the document root.
                        XmlNodeList list = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        // Each DataSupplier's inner XML has "/" removed and is then split on its
                        // opening tags. Name, Location and Comment text therefore land at indexes
                        // 1, 3 and 5, with the closing tags in the even slots. With several
                        // suppliers, the last one wins.
                        for (int i = 0; i < list.Count; i++)
                        {
                            dataSupplier.Add(list[i].InnerXml.Replace("/",""));
                        }
                        for (int i = 0; i < dataSupplier.Count; i++)
                        {
                            // For example,
                            // "<Name>Muster<Name><Location>Stadt<Location><Comment>42<Comment>"
                            // splits into "", "Muster", "", "Stadt", "", "42" and "". Because
                            // every "/" was removed first, a value such as "A/B" arrives as "AB".
                            string[] trenner = {"<Name>","<Location>","<Comment>" };
                            string[] werte = dataSupplier[i].Split(trenner, StringSplitOptions.None);

                            // An escaped ampersand in the name becomes "und", and line breaks
                            // become spaces.
                            string name1 = werte[1].Replace("&amp;", "und");
                            name1 = name1.Replace("\r"," ").Replace("\n"," ");
                            // A supplier with fewer than six parts, such as one without a Comment
                            // element, throws here. The catch shows the message, and that
                            // supplier's name and place are not applied.
                            string ort = werte[3];
                            string ersteller_berater_nummer = werte[5];

                            MandantenstammFakoren.Name1 = name1;
                            MandantenstammFakoren.Kurzbezeichnung = name1;
                            MandantenstammFakoren.Ort = ort;
                            // PathOriginalFibu is the folder holding index.xml, which is the same
                            // folder as the bookings file.
                            MandantenstammFakoren.PathOriginalFibu = fi.DirectoryName;
                            MandantenstammFakoren.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception e)
                {
                    // A failure while reading the client name does not end the method; the
                    // key-account detection below still runs.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                try
                {
                    List<string> geffi = new List<string>();
                    List<string> SK = new List<string>();
                    // Only the first sachkonten file found below the period path is read.
                    geffi = Directory.EnumerateFiles(PathZeitraum, "fibu_sachkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    if (geffi.Count > 0)
                    {
                        // The sachkonten table is read by fixed position: column 5 is the account
                        // label and column 2 is the account number. Each search takes the first
                        // label that starts with the given text.
                        int KTOSpalte = 5;
                        int SkrInfoSpalte = 2;

                        string skrInfoBank = string.Empty;
                        string skrInfoForderungenLuL = string.Empty;
                        string skrInfoGeldtransit = string.Empty;
                        string skrInfoKasse = string.Empty;
                        string skrInfoEdv = string.Empty;
                        string skrInfoVorTraegeSachkonten = string.Empty;
                        string skrInfoVerbindlichkeitenLuL = string.Empty;

                        // Every line must have at least six fields, because the label is read from
                        // index 5. A shorter line throws and ends the detection through the catch.
                        // Lines are split on every semicolon, so a quoted label that contains ";"
                        // shifts the columns.
                        SK = File.ReadAllLines(geffi[0], encoding).ToList();

                        for (int i = 0; i < SK.Count; i++)
                        {
                            // Bank
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("bank"))
                            {
                                skrInfoBank = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                // Parsing through Int64 removes leading zeros, for example
                                // "0001200" becomes "1200". A non-numeric value throws and ends
                                // the whole key-account detection with a notice.
                                skrInfoBank = Convert.ToString(Convert.ToInt64(skrInfoBank));
                                break;
                            }
                        }

                        // Each label search runs over all lines on its own and stops at the first
                        // match. When no label matches, the value stays an empty string.
                        // Receivables use the first label that starts with "forderungen aus".
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("forderungen aus"))
                            {
                                skrInfoForderungenLuL = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoForderungenLuL = Convert.ToString(Convert.ToInt64(skrInfoForderungenLuL));
                                break;
                            }
                        }

                        // The money-in-transit account uses the same first-match search. With two
                        // rows labelled "Geldtransit", the upper row's number is used.
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("geldtransit"))
                            {
                                skrInfoGeldtransit = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoGeldtransit = Convert.ToString(Convert.ToInt64(skrInfoGeldtransit));
                                break;
                            }
                        }

                        // Labels are lower-cased before the prefix test, so "KASSE" and "Kasse 2"
                        // both match, and the first such line wins.
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("kasse"))
                            {
                                skrInfoKasse = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoKasse = Convert.ToString(Convert.ToInt64(skrInfoKasse));
                                break;
                            }
                        }

                        // The prefix "edv" also matches any longer label that starts with these
                        // three letters.
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("edv"))
                            {
                                skrInfoEdv = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoEdv = Convert.ToString(Convert.ToInt64(skrInfoEdv));
                                break;
                            }
                        }

                        // This label contains "ä". It matches only when the file's text decodes to
                        // that character with the encoding set on this class.
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("saldovorträge sachkonten"))
                            {
                                skrInfoVorTraegeSachkonten = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoVorTraegeSachkonten = Convert.ToString(Convert.ToInt64(skrInfoVorTraegeSachkonten));
                                break;
                            }
                        }

                        // Liabilities search. As with the others, a non-numeric account number on
                        // the matched line throws in the Int64 conversion.
                        for (int i = 0; i < SK.Count; i++)
                        {
                            if (SK[i].Split(';').ElementAt(KTOSpalte).Replace("\"", "").ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                skrInfoVerbindlichkeitenLuL = SK[i].Split(';').ElementAt(SkrInfoSpalte).Replace("\"", "");
                                skrInfoVerbindlichkeitenLuL = Convert.ToString(Convert.ToInt64(skrInfoVerbindlichkeitenLuL));
                                break;
                            }
                        }

                        // All seven numbers go to SkrParameter together, and labels that were not
                        // found are passed as empty strings. The record itself is passed as the
                        // first argument.
                        MandantenstammFakoren.SkrParameter(MandantenstammFakoren,
                           skrInfoBank,
                           skrInfoForderungenLuL,
                           skrInfoGeldtransit,
                           skrInfoKasse,
                           skrInfoEdv,
                           skrInfoVorTraegeSachkonten,
                           skrInfoVerbindlichkeitenLuL);
                    }

                    // SkrParameter can set Result to false. In that case the client is returned
                    // with an empty client number, and any saved dtb_mandant2.csv is not applied.
                    if (!MandantenstammFakoren.Result)
                    {
                        MandantenstammFakoren.Mandantennummer = string.Empty;
                        ListeMandantenstamm.Add(MandantenstammFakoren);
                        return ListeMandantenstamm;
                    }
                    // A non-empty LaengePersonenkonten at this point is marked as "ermittelt".
                    if (!string.IsNullOrEmpty(MandantenstammFakoren.LaengePersonenkonten))
                    {
                        MandantenstammFakoren.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    geffi.Clear();
                    SK.Clear();
                }
                catch (Exception e)
                {
                    // Any failure in this block, including a non-numeric account number, shows a
                    // notice and then continues with the saved-file step below.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            // Like the first bookings search, this search is outside any try, so an error while
            // enumerating reaches the caller.
            List<string> geff = new List<string>();
            // A saved dtb_mandant2.csv found anywhere below the period path is passed to
            // MandantenstammGespeichert last, after the export-derived client data has been set.
            geff = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // All found files are handed over together. With none found, the record keeps only the
            // values taken from the export.
            if (geff.Count > 0)
            {
                MandantenstammFakoren.MandantenstammGespeichert(MandantenstammFakoren, geff);
            }
            ListeMandantenstamm.Add(MandantenstammFakoren);
            return ListeMandantenstamm;
        }
        #endregion

        #region DatenEinlesen
        /// <summary>
        /// Locates the tables under Path_Import, builds the column maps, and fills the import
        /// object through the four readers. A table whose file is missing, or whose area is
        /// switched off, is not read, and its lists on the import object are left as they were.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The balance reconciliation dictionary is replaced with an empty one at the start of
            // every import.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            FileInfo fi;
            // An empty path means the matching table is not read.
            string path_Personenkonten = string.Empty;
            string path_Sachkonten = string.Empty;
            string path_Buchungen_Kopfzeilen = string.Empty;
            string path_Buchungen = string.Empty;

            // Only known file names are picked up, and only when their area is enabled. Customers
            // and suppliers share one file, which is gated by Chk_Debitoren alone. With several
            // matches in subfolders, the last one enumerated wins.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories))
            {
                fi = new FileInfo(item);
                string name = fi.Name.ToLower();

                if (name.Equals("fibu_sachkonten.txt"))
                {
                    if (faktoren.Chk_Sachkonten) { path_Sachkonten = fi.FullName; }
                    continue;
                }
                if (name.Equals("fibu_personenkonten.txt"))
                {
                    if (faktoren.Chk_Debitoren) { path_Personenkonten = fi.FullName; }
                    continue;
                }
                if (name.Equals("fibu_buchungen.txt"))
                {
                    if (faktoren.Chk_Buchungen) { path_Buchungen = fi.FullName; }
                    continue;
                }
                // The header table is also gated by Chk_Buchungen, so headers and postings are
                // switched on or off together.
                if (name.Equals("fibu_buchungskopf.txt"))
                {
                    if (faktoren.Chk_Buchungen) { path_Buchungen_Kopfzeilen = fi.FullName; }
                    continue;
                }
            }

            // The field maps must be built before any table is read. The header file must be read
            // before the postings, because Buchungen resolves each row through Dict_BuchungKopf.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Each reader runs only when a path was found. DatenfelderErmitteln runs even when no
            // table was found, which leaves the maps empty.
            if (!string.IsNullOrEmpty(path_Sachkonten))
                Sachkonten(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(path_Personenkonten))
                Personenkonten(path_Personenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(path_Buchungen_Kopfzeilen))
                Buchungen_Kopfzeilen(path_Buchungen_Kopfzeilen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(path_Buchungen))
                Buchungen(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }
        #endregion

        #region DatenfelderErmitteln
        /// <summary>
        /// Builds column-name-to-position maps from the VariableLength entries in index.xml for
        /// each table, keyed by URL. Positions count only entries that have a Name, so for example
        /// Name entries at child 0, 2 and 3 give positions 0, 1 and 2.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All five maps are replaced before anything is read. If index.xml is missing or
            // unreadable they stay empty, and Personenkonten and Buchungen then skip every row
            // because no KontoNr column is found.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            // Dict_Buchungen_Sachkonten receives the columns of the posting-header table, which
            // Buchungen_Kopfzeilen reads with it.
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string index = "index.xml";
            List<string> Filelist = new List<string>();
            // index.xml is expected next to the first bookings file found. If no bookings file
            // exists, nothing is mapped and no notice is shown.
            Filelist = Directory.EnumerateFiles(faktoren.Path_Import, "fibu_buchungen.txt".ToLower(), SearchOption.AllDirectories).ToList();

            if (Filelist.Count > 0)
            {
                DirectoryInfo diMandant = new DirectoryInfo(Filelist.First());
                diMandant = diMandant.Parent;

                // When index.xml is not in that folder, a notice is shown and all maps stay empty.
                if (File.Exists(Path.Combine(diMandant.FullName, index)))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    try
                    {
                        doc.Load(Path.Combine(diMandant.FullName, index));
                        // A table whose URL contains several of these file names is mapped more
                        // than once. Adding a duplicate field name throws, and the rest of that
                        // table is then left out.
                        foreach (XmlNode root in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // Sachkonten
                            if ((root.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_sachkonten.txt"))
                            {
                                // A table without a VariableLength element gives null here.
                                // Accessing ChildNodes then throws, and the catch moves on to the
                                // next table.
                                XmlNode rootnode = root.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode root2 in rootnode.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        // A child without a Name element yields null here, so
                                        // reading InnerText throws. The catch skips that child
                                        // without advancing i.
                                        try { df.Feld = root2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Feld, i);
                                        // i advances only after a successful Add, so it counts
                                        // named columns in order. This matches the field positions
                                        // in the split rows.
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Personenkonten
                            if ((root.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_personenkonten.txt"))
                            {
                                // Same mapping for the person-account table, filling
                                // Dict_Personenkonten.
                                XmlNode rootnode = root.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode root2 in rootnode.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try { df.Feld = root2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Personenkonten.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Buchungen
                            if ((root.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_buchungen.txt"))
                            {
                                // Same mapping for the postings table, filling Dict_Buchungen.
                                // Contains is used, so a URL naming "fibu_buchungskopf.txt" does
                                // not match here.
                                XmlNode rootnode = root.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode root2 in rootnode.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try { df.Feld = root2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Buchungskopf
                            if ((root.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_buchungskopf.txt"))
                            {
                                // The header table's columns go into Dict_Buchungen_Sachkonten.
                                XmlNode rootnode = root.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode root2 in rootnode.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try { df.Feld = root2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Saldenliste
                            if ((root.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibu_kontensalden.txt"))
                            {
                                // Balance-table mapping. Its catch is empty instead of continue,
                                // which has the same effect because this is the last check in the
                                // loop.
                                XmlNode rootnode = root.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode root2 in rootnode.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try { df.Feld = root2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Saldenliste.Add(df.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After this notice the method returns normally. DatenEinlesen still calls
                        // the readers, using the maps filled up to the failing table.
                        MessageBox.Show(ex.Message + Environment.NewLine +
                                     Environment.NewLine +
                                     "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine +
                                     Environment.NewLine +
                                     "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.",
                       "Index.xml",
                       MessageBoxButtons.OK,
                       MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                Filelist.Clear();
            }
        }
        #endregion

        #region Sachkonten
        /// <summary>
        /// Reads the ledger-account table row by row, using column positions from Dict_Sachkonten.
        /// Each account number is normalised, converted through kontenrahmen_Alt, split into main
        /// and sub-account when it has a dot, extended when numeric, and added to the import lists.
        /// Both lists are sorted by account number at the end.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are read through PrepareData, with ";" as the separator and this class's
            // encoding.
            List<string[]> ListeArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // DataLine counts rows from 1 and is passed to the error notice, so the failing row
            // can be found.
            int DataLine = 0;
            foreach (string[] Array in ListeArray)
            {
                DataLine++;
                // New records are created for every row; the sub-account record is filled only for
                // a dotted account.
                Sachkonto stammdaten = new Sachkonto();
                Unterkonto stammdatenUnterkonto = new Unterkonto();

                try
                {
                    // Master data gets the fiscal-year start as its date, together with the new
                    // client number.
                    stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KontoNr", out index))
                    {
                        // A row shorter than the mapped position throws IndexOutOfRangeException
                        // and goes to the error dialog.
                        stammdaten.AltKonto = Array[index].Replace("\"", "");
                        double result3;
                        // Numeric account numbers are normalised through double, so "01200"
                        // becomes "1200". Non-numeric values are kept as they are.
                        if (double.TryParse(stammdaten.AltKonto, out result3))
                        {
                            stammdaten.AltKonto = result3.ToString();
                        }

                        // The converted number may still carry a ".sub" part, which the label step
                        // below splits off.
                        stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammdaten.AltKonto, faktoren.KrWechselAktiv);
                        double result;
                        // A converted account that is not numeric is rejected. Without a
                        // chart-of-accounts change it is listed for a notice; with a change it is
                        // dropped without any notice.
                        if (!double.TryParse(stammdaten.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammdaten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammdaten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }

                    // If the table has no Bezeichnung1 column, this block is skipped. The
                    // dotted-account split then does not happen, and the account stays as
                    // converted.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung1", out index))
                    {
                        stammdaten.KURZBEZ = Array[index].Replace("\"", "");
                        stammdaten.BEZEICHNUNG = Array[index].Replace("\"", "");

                        // A converted account of the form "konto.sub" becomes the main account
                        // plus a sub-account record. The main account then loses its label, so
                        // Dict_Beschriftungen stores an empty label for it.
                        string[] konto = stammdaten.KONTO.Split('.');

                        if (konto.Length > 1)
                        {
                            stammdaten.KONTO = konto[0];
                            // For example, a converted "1200.3" gives main account "1200" and
                            // sub-account "3", and the sub-account carries the original label. A
                            // non-numeric Mandant_Nummer_Neu throws here and sends the row to the
                            // error dialog.
                            stammdatenUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, konto[1], stammdaten.BEZEICHNUNG, konto[0]);
                            stammdaten.KURZBEZ = "";
                            stammdaten.BEZEICHNUNG = "";
                        }
                    }

                    double temp_konto;
                    // Number extension runs only on a numeric account, which after a split is the
                    // main part.
                    if (double.TryParse(stammdaten.KONTO, out temp_konto))
                    {
                        stammdaten.Sachkonto_Nummern_Erweitern(stammdaten, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammdaten);

                    // The sub-account record is added only when SATZARTUKTO is "UK".
                    // UnterkontoSachkontoErmitteln is the only call here that fills it, and it
                    // runs only for dotted accounts.
                    if (stammdatenUnterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammdatenUnterkonto);
                    }

                    // The first label seen for an account is kept; later rows with the same
                    // account do not overwrite it.
                    if (!Dict_Beschriftungen.ContainsKey(stammdaten.KONTO))
                    {
                        Dict_Beschriftungen.Add(stammdaten.KONTO, stammdaten.KURZBEZ);
                    }
                }
                catch (Exception e)
                {
                    // The error dialog decides per row. OK skips the bad row; anything else ends
                    // the import of this table, and the list stays unsorted.
                    if (stammdaten.ErrorResult(e, Convert.ToInt64(DataLine)).ToString().Equals("OK"))
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeArray.Clear();

            // Sorting converts every KONTO to Int64. A non-numeric account left in either list
            // makes the sort throw.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        #endregion

        #region Personenkonten
        /// <summary>
        /// Reads the person-account table, then converts and range-checks each account number and
        /// fills names, address and collective account. Each row goes to customers or suppliers
        /// according to DebitorKreditor. Along the way it fills kontenrahmen_Alt.dictSkipkonten
        /// with every collective account it sees, which Buchungen uses afterwards.
        /// </summary>
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The skip-account list is rebuilt for each run. Postings rely on it being filled here
            // first.
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            List<string[]> ListeArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int DataLine = 0;
            foreach (string[] Array in ListeArray)
            {
                DataLine++;
                Personenkonto stammdaten = new Personenkonto();
                try
                {
                    stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("KontoNr", out index))
                    {
                        stammdaten.AltKonto = Array[index].Replace("\"", "");
                        double result3;
                        if (double.TryParse(stammdaten.AltKonto, out result3))
                        {
                            stammdaten.AltKonto = result3.ToString();
                        }

                        // Conversion uses the person-account rules of the old chart, and a
                        // non-numeric result is rejected in the same way as in Sachkonten.
                        stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammdaten.AltKonto, faktoren.KrWechselAktiv);
                        double result;
                        if (!double.TryParse(stammdaten.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammdaten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // Person accounts are multiplied only when
                            // Multiplikator_Personenkonten is above 1. For example, 10001 × 10 =
                            // 100010. The result must then lie between Neu_Skr_Von_Debitoren and
                            // Neu_Skr_Bis_Kreditoren.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Convert.ToInt64 needs a whole number. A converted account such
                                // as "10001.5" passes the double check above but throws here and
                                // goes to the error dialog.
                                stammdaten.KONTO = Convert.ToString((Convert.ToInt64(stammdaten.KONTO)) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The range check also runs when no multiplier applies. For example,
                            // with a customer start of 10000 and a supplier end of 99999, the
                            // multiplied account 100010 falls outside the range.
                            if (Convert.ToInt64(stammdaten.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammdaten.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // OK lists the account for a notice and goes on; any other answer
                                // ends the whole person-account import.
                                if (stammdaten.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammdaten);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Without a KontoNr column, every row is skipped.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name1", out index))
                    {
                        stammdaten.BEZEICHNUNG = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name2", out index))
                    {
                        stammdaten.BEZEICHNUNG2 = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Kurzbezeichnung", out index))
                    {
                        stammdaten.KURZBEZ = Array[index].Replace("\"", "");
                    }

                    // When no Kurzbezeichnung is given, the short label falls back to Name1.
                    if (string.IsNullOrEmpty(stammdaten.KURZBEZ))
                    {
                        stammdaten.KURZBEZ = stammdaten.BEZEICHNUNG;
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("DebitorKreditor", out index))
                    {
                        stammdaten.PersonenArt = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Strasse", out index))
                    {
                        // The street is joined with the column right after it, so the export must
                        // keep that column directly behind Strasse.
                        stammdaten.STRASSE = Array[index].Replace("\"", "")+" "+ Array[index + 1].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postleitzahl", out index))
                    {
                        stammdaten.PLZ = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Ort", out index))
                    {
                        stammdaten.ORT = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Staat", out index))
                    {
                        // The country is stored with "DE" replaced by "D". The ISO code is only
                        // set when the raw value has exactly two characters.
                        stammdaten.LAND = Array[index].Replace("\"", "").Replace("DE","D");
                        if (Array[index].Replace("\"", "").Length == 2)
                        {
                            stammdaten.LandIsoCode = Array[index].Replace("\"", "");
                        }
                    }

                    // The post-office box and its postal code are copied unchanged.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("PostfachPostleitzahl", out index))
                    {
                        stammdaten.PLZPOSTFACH = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postfach", out index))
                    {
                        stammdaten.POSTFACH = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("SammelKontoNr", out index))
                    {
                        // The raw SammelKontoNr is stored first, before the chart conversion below
                        // replaces it.
                        stammdaten.VERDICHTKONTO = Array[index].Replace("\"", "");

                        // Every collective account is recorded as a skip account, so postings on
                        // it are ignored later in Buchungen.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(stammdaten.VERDICHTKONTO))
                        {
                            // The skip key is the unconverted value as read, because Buchungen
                            // checks the raw posting account, not the converted one.
                            kontenrahmen_Alt.dictSkipkonten.Add(stammdaten.VERDICHTKONTO, 0);
                        }
                    }

                    // The collective account is converted with the chart-of-accounts rules, and
                    // only the part before a dot is kept, so "1400.2" becomes "1400".
                    stammdaten.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammdaten.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    string[] verdichtkonto = stammdaten.VERDICHTKONTO.Split('.');
                    if (verdichtkonto.Length > 1)
                    {
                        stammdaten.VERDICHTKONTO = verdichtkonto[0];
                    }

                    // Extension needs a numeric collective account; a non-numeric value throws and
                    // goes to the error dialog.
                    if (!string.IsNullOrEmpty(stammdaten.VERDICHTKONTO))
                        stammdaten.VerdichtungskontoErweitern(Convert.ToInt64(stammdaten.VERDICHTKONTO), faktoren);

                    // Only "D" (any case) makes a customer; any other or missing type makes a
                    // supplier.
                    if (stammdaten.PersonenArt.ToLower() == "d")
                    {
                        stammdaten.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammdaten);
                    }
                    else
                    {
                        stammdaten.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammdaten);
                    }
                }
                catch (Exception e)
                {
                    // As in Sachkonten, OK skips the row, while any other answer ends the table
                    // without sorting the customer and supplier lists.
                    if (stammdaten.ErrorResult(e, Convert.ToInt64(DataLine)).ToString().Equals("OK"))
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeArray.Clear();

            // Every row added above already passed Convert.ToInt64 on its KONTO, so this sort
            // accepts all newly added rows.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion

        #region Buchungen_Kopfzeilen
        /// <summary>
        /// Reads the posting-header table into Dict_BuchungKopf, keyed by BuchId, using column
        /// positions from Dict_Buchungen_Sachkonten. Each header carries the posting type, document
        /// number and date, foreign document number, booking date and the opening-balance flag that
        /// Buchungen copies onto its detail rows.
        /// </summary>
        private void Buchungen_Kopfzeilen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rebuilt on each call, so headers from an earlier run do not carry over.
            Dict_BuchungKopf = new Dictionary<string, Buchung>();

            // Liste füllen            
            List<string[]> ListeArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int DataLine = 0;
            foreach (string[] Array in ListeArray)
            {
                DataLine++;
                Buchung buchung = new Buchung();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsart", out index))
                    {
                        // The raw posting type is kept in BU_FREIESFELD10, and Buchungen compares
                        // it with "op-restposten".
                        buchung.BU_FREIESFELD10 = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BuchId", out index))
                    {
                        // BuchId is the join key between header rows and detail rows.
                        buchung.SortNumber = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnummer", out index))
                    {
                        buchung.BELEGNR = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out index))
                    {
                        // Dates are kept as read text; Buchungen converts them later with
                        // Convert.ToDateTime.
                        buchung.BELEGDATUM = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("FremdBelegnummer", out index))
                    {
                        buchung.BELEGNR2 = Array[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out index))
                    {
                        buchung.BUCHUNGSDATUMTAG = Array[index].Replace("\"", "");
                    }

                    // Only the exact text "eröffnungsbilanzbuchung" (any case) marks an
                    // opening-balance posting; every other type clears the flag. The later
                    // opening-balance branch compares against "ja".
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsart", out index))
                    {
                        buchung.KennungEB = Array[index].Replace("\"", "");
                        if (buchung.KennungEB.ToLower().Equals("eröffnungsbilanzbuchung"))
                        {
                            buchung.KennungEB = "ja";
                        }
                        else
                        {
                            buchung.KennungEB = string.Empty;
                        }
                    }

                    // A later header with the same BuchId is ignored, so the first one applies to
                    // all of its detail rows.
                    if (!Dict_BuchungKopf.ContainsKey(buchung.SortNumber))
                    {
                        Dict_BuchungKopf.Add(buchung.SortNumber, buchung);
                    }
                }
                catch (Exception e)
                {
                    // OK skips the faulty header, and any other answer stops reading headers.
                    // Detail rows whose header was not read are then dropped in Buchungen.
                    if (buchung.ErrorResult(e, Convert.ToInt64(DataLine)).ToString().Equals("OK"))
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeArray.Clear();
        }
        #endregion

        #region Buchungen
        /// <summary>
        /// Reads the postings table with Dict_Buchungen positions and keeps a row only if it passes
        /// several filters. It needs a matching fiscal year, an account that is neither a skip
        /// account nor rejected, and a non-zero amount. It also needs a header that is not
        /// "OP-Restposten" and a booking date that can be parsed. Kept rows get the header's
        /// document data, a rebuilt date, cost centres and a posting key before they go into
        /// ListeBuchung.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int DataLine = 0;
            foreach (string[] Array in ListeArray)
            {
                DataLine++;
                Buchung buchung = new Buchung();
                // The sub-account object is handed to Ermitteln_Konto together with the posting.
                Unterkonto buchungUnterkonto = new Unterkonto();

                try
                {
                    int index;
                    // WJ 
                    double parsevalue;
                    int wirtschaftsjahr;
                    // Rows whose fiscal year parses and differs from the calendar year of
                    // Wj_Beginn are skipped. An unparsable or missing year keeps the row.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Wirtschaftsjahr", out index))
                    {
                        if (int.TryParse(Array[index].Replace("\"", ""), out wirtschaftsjahr))
                        {
                            // For example, a row whose Wirtschaftsjahr is one less than the year
                            // of Wj_Beginn is skipped, and a row with the same year is kept. A
                            // Wj_Beginn that cannot be read as a date throws for every row that
                            // has a numeric fiscal year.
                            if (wirtschaftsjahr != Convert.ToInt32(Convert.ToDateTime(faktoren.Wj_Beginn).Year))
                            {
                                continue;
                            }
                        }
                    }

                    // Mandant
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoNr", out index))
                    {
                        // KONTO
                        buchung.AltKonto = Array[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(buchung.AltKonto, out result))
                        {
                            buchung.AltKonto = result.ToString();
                        }

                        // Whole-number account numbers are normalised through Int64 before the
                        // skip lookup, so "1200.0" and "1200" match the same entry in
                        // dictSkipkonten. Personenkonten fills that lookup with the collective
                        // accounts.
                        bool SkipCheck = false;
                        if (double.TryParse(buchung.AltKonto, out parsevalue))
                        {
                            // For example, "01200" was already turned into "1200" above, and Int64
                            // keeps it as "1200". A value with a decimal part throws here and goes
                            // to the error dialog.
                            SkipCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            SkipCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (SkipCheck)
                        {
                            continue;
                        }

                        // Ermitteln_Konto returns the converted account and may mark the posting
                        // as rejected.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, buchungUnterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            // Rejected postings are listed for a notice and are not imported.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        // Without a KontoNr column, every posting row is skipped.
                        continue;
                    }

                    // GEGENKONTO
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GegenKontoNr", out index))
                    {
                        // The contra account defaults to "0". If reading or converting it fails,
                        // both the raw value and the converted value fall back to "0".
                        buchung.BU_FREIESFELD1 = "0";
                        try 
                        {
                            buchung.AltGegenkonto = Array[index].Replace("\"", "");
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            // The raw contra account goes into BU_FREIESFELD1 and its converted
                            // form into BU_FREIESFELD2. GEGENKONTO itself is set further down,
                            // from the opening-balance or clearing account.
                            buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }
                        catch (Exception)
                        {
                            buchung.AltGegenkonto = "0";
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            buchung.BU_FREIESFELD2 = "0";
                        }
                    }

                    // Betrag
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out index) && !string.IsNullOrEmpty(Array[index].Replace("\"", "")))
                    {
                        buchung.BETRAG = Convert.ToDouble(Array[index].Replace("\"", ""));
                    }

                    // Zero or missing amounts drop the row. This check has to run before the sign
                    // flip below, because the flip cannot change a zero.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out index))
                    {
                        buchung.BetragVorzeichen = Array[index].Replace("\"", "");
                    }

                    // Credit ("H", any case) is stored as a negative amount; every other marker
                    // stays positive.
                    if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                    {
                        // For example, 150 with marker "H" becomes -150, while "S" keeps 150.
                        buchung.BETRAG *= -1;
                    }

                    // Buchungstext
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                    {
                        // Semicolons in the text are replaced with hyphens, because the field
                        // separator of the tables is ";".
                        buchung.BUCHUNGSTEXT = Array[index].Replace("\"", "").Replace(";", "-");
                    }

                    // KOST1
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out index))
                    {
                        buchung.KOST1 = Array[index].Replace("\"", string.Empty);
                        buchung.GKOST1 = Array[index].Replace("\"", string.Empty);
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                        {
                            // For example, a raw cost centre "100" mapped to "200" in Dict_Kost1
                            // sets both KOST1 and GKOST1 to "200". Unmapped values are kept as
                            // read.
                            buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                            buchung.GKOST1 = buchung.KOST1;
                        }
                        // A cost centre of "0", whether read directly or produced by the mapping,
                        // means that none is set, so it is cleared on both sides.
                        if (buchung.KOST1.Equals("0"))
                        {
                            buchung.KOST1 = string.Empty;
                            buchung.GKOST1 = buchung.KOST1;
                        }
                    }

                    // KOST2
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostentraeger", out index))
                    {
                        buchung.KOST2 = Array[index].Replace("\"", string.Empty);
                        buchung.GKOST2 = Array[index].Replace("\"", string.Empty);
                        // Cost objects use Dict_Kost2 and follow the same "0" rule as cost
                        // centres.
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                        {
                            buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                            buchung.GKOST2 = buchung.KOST2;
                        }
                        if (buchung.KOST2.Equals("0"))
                        {
                            buchung.KOST2 = string.Empty;
                            buchung.GKOST2 = buchung.KOST2;
                        }
                    }

                    // The column index is looked up in the postings field map
                    // (Dict_Buchungen), so BuchId may sit at any position in this table.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BuchId", out index))
                    {
                        buchung.SortNumber = Array[index].Replace("\"", "");
                    }

                    // A detail row is kept only when its BuchId matches a header row; rows without
                    // a header, and rows whose header type is "OP-Restposten", are dropped. The
                    // header file must therefore be read before this file, which DatenEinlesen
                    // ensures.
                    if (Dict_BuchungKopf.ContainsKey(buchung.SortNumber))
                    {
                        buchung.BU_FREIESFELD10 = Dict_BuchungKopf[buchung.SortNumber].BU_FREIESFELD10;

                        // The comparison ignores case, so "OP-Restposten" and "op-restposten" both
                        // drop the row.
                        if (buchung.BU_FREIESFELD10.ToLower().Equals("op-restposten"))
                        {
                            continue;
                        }
                        else
                        {
                            // The header's document date is parsed with Convert.ToDateTime, and an
                            // unreadable date throws and goes to the error dialog.
                            buchung.BELEGDATUM = Dict_BuchungKopf[buchung.SortNumber].BELEGDATUM;
                            // The document date is checked before the booking date is taken from
                            // the header. Lines 1200-1203 then copy the header fields again, so
                            // the value from the header is the final one.
                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                            buchung.BUCHUNGSDATUMTAG = Dict_BuchungKopf[buchung.SortNumber].BUCHUNGSDATUMTAG;
                            // The check receives the header's booking date as text, before it is
                            // reformatted below.
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);

                            DateTime dateTime;
                            // A booking date that cannot be parsed drops the row without any
                            // dialog.
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out dateTime))
                            {
                                // Rebuilds the date as day.month.year with the month padded and
                                // the day not padded. For example, 5 March 2023 becomes
                                // "5.03.2023".
                                string tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (monat.Length == 2)
                                {
                                    monat = "0" + monat;
                                }
                                string jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BUCHUNGSDATUMTAG = tag + monat + jahr;
                                // The fiscal-year month is derived from Wj_Beginn and the rebuilt
                                // date text.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                                // Calendar month and year are stored without padding; March, for
                                // example, becomes "3".
                                buchung.KaldenderJahrMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                continue;
                            }

                            buchung.BELEGDATUM = Dict_BuchungKopf[buchung.SortNumber].BELEGDATUM;
                            buchung.BELEGNR = Dict_BuchungKopf[buchung.SortNumber].BELEGNR;
                            buchung.BELEGNR2 = Dict_BuchungKopf[buchung.SortNumber].BELEGNR2;
                            // The opening-balance flag comes only from the header, so the branch
                            // below treats all detail rows of one header alike.
                            buchung.KennungEB = Dict_BuchungKopf[buchung.SortNumber].KennungEB;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // Opening-balance rows get posting key 7 and the balance-carried-forward
                    // account of their range: ledger accounts up to Neu_Skr_Bis_Sachkonten,
                    // customers from Neu_Skr_Von_Debitoren up to and including
                    // Neu_Skr_Bis_Debitoren, and everything else counts as a supplier. All other
                    // rows get key 4 against the clearing account.
                    if (buchung.KennungEB.Equals("ja"))
                    {
                        // Convert.ToInt64 on the converted account throws for a non-integer value
                        // and sends the row to the error dialog. For example, with
                        // Neu_Skr_Bis_Sachkonten at 9999, account 1200 counts as a ledger account,
                        // and its opening balance goes against Neu_Skr_Sv_Sach.
                        if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            //Sachkonten 7
                            buchung.BUCHUNGSSL = "7";
                            // Only opening-balance rows get BetragSaldovortrag, which is set to
                            // the already signed amount.
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            //Debitoren 7
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            //Kreditoren 7
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                    }
                    else
                    {
                        // Standard rows get no carried-forward amount here.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Rows dropped by the filters above are not added to any list, except rejected
                    // accounts, which went to the notice list.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    // OK skips the failing posting row; any other answer stops reading the
                    // remaining postings.
                    if (buchung.ErrorResult(e, Convert.ToInt64(DataLine)).ToString().Equals("OK"))
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeArray.Clear();
        }
        #endregion
    }
}
