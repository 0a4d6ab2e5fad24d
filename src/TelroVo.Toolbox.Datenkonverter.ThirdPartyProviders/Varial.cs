/*
 * Converts one accounting export into the client, account and posting objects collected by
 * ThirdPartyProvidersImport, and handles two export layouts. When sachkonto.csv is present,
 * DatenfelderErmitteln first reads column names from index.xml into name-to-position dictionaries,
 * and the Neu and NEU readers then look up every field by name. Otherwise the fbexp*.csv files are
 * read with fixed column indexes by the Alt methods. Account numbers pass through kontenrahmen_Alt
 * for conversion and skip checks. Rejected lines go to the static hint lists of
 * ThirdPartyProvidersImport, and after an exception each reader asks ErrorResult whether to
 * continue or stop.
 */
#pragma warning disable SYSLIB1045 // Konvertieren, um GeneratedRegexAttribute zu verwenden.
using Microsoft.VisualBasic.FileIO;

using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.IO;
using System.Xml;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most option properties are fixed constants that tell the host which import steps and prefix
    /// fields to offer. Only Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and
    /// encoding can be set from outside. An instance carries state between calls through
    /// dict_Firma, which DatenfelderErmitteln rebuilds on every run.
    /// </summary>
    public class Varial : IThirdPartyProvider
    {
        /// <summary>
        /// Maps each column name of firma.csv to its zero-based position. It is rebuilt by
        /// DatenfelderErmitteln and read only while client data is extracted. When index.xml is
        /// missing or has no firma table, it stays empty and no client field is filled from the
        /// file.
        /// </summary>
        private Dictionary<string, int> dict_Firma = new Dictionary<string, int>();

        #region global

        //Beschriftung
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }

        public Boolean cbx_Aufbereitung_Enabled { get; set; }


        public Boolean Buchungskreisverwaltung { get; set; }


        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        //Checkboxen        
        public Boolean chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        /// <summary>
        /// Fixed-asset data is neither offered nor preselected for this export.
        /// </summary>
        public Boolean chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Postings, customer accounts, supplier accounts and ledger accounts are offered and
        /// preselected. DatenEinlesen still tests the matching faktoren.Chk_ flags before it calls
        /// each reader, so deselecting one skips that reader.
        /// </summary>
        public Boolean chk_Buchungen_Enabled { get { return true; } }
        public Boolean chk_Buchungen_Checked { get { return true; } }

        public Boolean chk_Debitoren_Enabled { get { return true; } }
        public Boolean chk_Debitoren_Checked { get { return true; } }

        public Boolean chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public Boolean chk_Finanzbuchhaltung_Checked { get { return true; } }

        public Boolean chk_Kreditoren_Enabled { get { return true; } }
        public Boolean chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client step is checked but disabled, so the user cannot deselect it.
        /// </summary>
        public Boolean chk_Mandant_Enabled { get { return false; } }
        public Boolean chk_Mandant_Checked { get { return true; } }

        /// <summary>
        /// Open-item lists and balance lists are not supported here: both the Enabled and Checked
        /// answers are false.
        /// </summary>
        public Boolean chk_OpListen_Enabled { get { return false; } }
        public Boolean chk_OpListen_Checked { get { return false; } }

        public Boolean chk_Sachkonten_Enabled { get { return true; } }
        public Boolean chk_Sachkonten_Checked { get { return true; } }

        public Boolean chk_SaldenListen_Enabled { get { return false; } }
        public Boolean chk_SaldenListen_Checked { get { return false; } }

        public Boolean Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// Free fields are switched on; the posting readers fill BU_FREIESFELD1 with the exported
        /// contra account and BU_FREIESFELD2 with the tax rate.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        //*** Felder Skipkonten
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Windows code page 1252 is the default for every ReadAllLines and StreamReader in this
        /// class. Text comparisons that contain umlauts, such as the balance-forward account
        /// search, only match when the file is decoded with the right code page.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        //*** Felder Präfix
        public Boolean Praefix_Freischalten { get { return true; } }
        /// <summary>
        /// Only prepending a prefix to person accounts is offered, and it is unchecked by default;
        /// replacing is neither offered nor checked.
        /// </summary>
        public Boolean Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public Boolean Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public Boolean Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public Boolean Praefix_Chk_Voranstellen_Enabled { get { return true; } }

        /// <summary>
        /// These are the default numbers for the customer and supplier prefix fields. The prefixing
        /// itself uses faktoren.Praefix_Debitor and Praefix_Kreditor as text placed in front of the
        /// converted account, so prefix 1 and account 10005 give 110005. It happens only in the
        /// GDPdU readers, and only when Praefix_Personen_Voranstellen is set.
        /// </summary>
        public Int32 Praefix_Txt_Debitoren_Value { get { return 1; } }

        public Int32 Praefix_Txt_Kreditoren_Value { get { return 7; } }

        // **** weitere
        public String NameDerKlasse { get { return this.ToString(); } }
        /// <summary>
        /// Returns true for either of two complete file sets. One is the GDPdU set: firma.csv,
        /// sachbuchungen.csv, sachkonto.csv, personenkonto.csv and index.xml. The other is any list
        /// that holds fbexpfir.csv. For example, a list with four of the five GDPdU files and no
        /// fbexpfir.csv gives false, while a list holding only FBEXPFIR.CSV gives true. Customer
        /// and supplier posting files are not required for either set.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string firma = "firma.csv";
            string fbexpfir = "fbexpfir.csv";

            string sachbuchungen = "sachbuchungen.csv";
            string sachkonto = "sachkonto.csv";
            string personenkonto = "personenkonto.csv";

            string indexXml = "index.xml";

            Boolean firmaVorhanden = false;
            Boolean fbexpfirVorhanden = false;

            Boolean sachbuchungenVorhanden = false;
            Boolean sachkontoVorhanden = false;
            Boolean personenkontoVorhanden = false;

            Boolean indexXmlVorhanden = false;

            Boolean vollstaendigeDatenbasis = false;

            foreach (string fileNamePath in FremdanbieterInfos)
            {
                FileInfo fileInfo = new FileInfo(fileNamePath);
                // Only the lower-cased file name is compared and the directory is ignored, so the
                // files may come from different folders. A name that matches twice changes
                // nothing.
                if (fileInfo.Name.ToLower().Equals(firma)) { firmaVorhanden = true; }
                if (fileInfo.Name.ToLower().Equals(fbexpfir)) { fbexpfirVorhanden = true; }
                if (fileInfo.Name.ToLower().Equals(sachbuchungen)) { sachbuchungenVorhanden = true; }
                if (fileInfo.Name.ToLower().Equals(sachkonto)) { sachkontoVorhanden = true; }
                if (fileInfo.Name.ToLower().Equals(personenkonto)) { personenkontoVorhanden = true; }
                if (fileInfo.Name.ToLower().Equals(indexXml)) { indexXmlVorhanden = true; }
            }

            // The non-short-circuit & evaluates every flag but gives the same result as &&. For
            // the older layout only its client file is tested; its account and posting files are
            // not checked here.
            if (firmaVorhanden & sachbuchungenVorhanden & sachkontoVorhanden & personenkontoVorhanden & indexXmlVorhanden) { vollstaendigeDatenbasis = true; }
            else if (fbexpfirVorhanden) { vollstaendigeDatenbasis = true; }

            return vollstaendigeDatenbasis;
        }
        #endregion global

        #region Methoden

        /// <summary>
        /// Lists the single provider name this class handles; SetControls compares the requested
        /// name against this list.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            return new List<string> { "Varial" };
        }

        /// <summary>
        /// Returns true only when ProviderName exactly matches an entry of EmbeddedProvider. The
        /// comparison is ordinal and case-sensitive, so a name differing only in case gives false.
        /// </summary>
        public Boolean SetControls(String ProviderName)
        {
            Boolean providerControls = false;
            foreach (String str in EmbeddedProvider()) { if (str == ProviderName) { providerControls = true; break; } }
           
            return providerControls;
        }
        /// <summary>
        /// Builds the client record for the export under PathZeitraum and returns a list that holds
        /// exactly one Mandantenstamm on every path shown. An empty Mandantennummer tells the
        /// caller that the folder was rejected. The faktoren argument is replaced by a fresh
        /// instance before use, so the caller's object is never read or changed.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
        {
            Analyse Analyse = new Analyse();
            List<Mandantenstamm> MandantList = new List<Mandantenstamm>();
            FileInfo fileInfo;
            string fileFullName;
            List<string> lines = new List<string>();
            Mandantenstamm Mandant = new Mandantenstamm();

            // In manual detection, FremdanbieterCheckManuell decides Mandant.Result. Any other
            // ErkennungArt accepts the folder without a check.
            if (ErkennungArt == "manuell") { Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandant); }
            else { Mandant.Result = true; }
            List<String> liste;
            // If the check failed and the user confirms ErrorResult with OK, an entry with an
            // empty number is returned at once. Any other answer falls through to the dtb_mandant2
            // lookup and returns the Mandant unfilled.
            if (!Mandant.Result)
            {//Ausschluss
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandant.Mandantennummer = String.Empty;
                    MandantList.Add(Mandant);
                    return MandantList;
                }
            }
            else
            {
                List<String> liste_AnzahlJahre = new List<String>();

                // Counts the files matching *firm*.csv in the whole tree. More than one match, for
                // example two firma.csv files in different year folders, means several clients or
                // years would be mixed, so the folder is rejected.
                liste_AnzahlJahre = Directory.EnumerateFiles(PathZeitraum, "*firm*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (liste_AnzahlJahre.Count > 1)
                {
                    // The dialog answer is ignored: whichever button is pressed, the folder is
                    // rejected with an empty number and Result false.
                    if (Mandant.Error_AnzahlJahre_Result(liste_AnzahlJahre.Count, NameDerKlasse.Split('.').Last()).ToString() == "OK") { }
                    liste_AnzahlJahre.Clear();
                    Mandant.Mandantennummer = String.Empty;
                    Mandant.Result = false;
                    MandantList.Add(Mandant);
                    return MandantList;
                }
                // The new Faktoren only carries PathZeitraum, which is all DatenfelderErmitteln
                // needs to find index.xml. Exceptions are swallowed, so dict_Firma may end up
                // empty or partly filled, and missing columns are skipped in the loop below.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();

                faktoren.Path_Import = PathZeitraum;

                try
                {
                    DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
                }
                catch (Exception) { }

                try
                {
                    // Looks for the client file among all CSV files in the tree. The first one
                    // whose lower-cased name contains "firm" is read, and the break after it ends
                    // the search. A read or parse failure shows a message and the search moves on
                    // to the next file.
                    foreach (String fileNamePath in Directory.EnumerateFiles(PathZeitraum, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        fileInfo = new FileInfo(fileNamePath);
                        string fileName = fileInfo.Name.ToLower();
                        fileFullName = fileInfo.FullName;

                        if (fileName.Contains("firm"))
                        {
                            try
                            {
                                // The file is decoded with the class encoding. Lines are split
                                // later on plain semicolons, with no quote handling.
                                lines = File.ReadAllLines(fileFullName, encoding).ToList();
                                // Exactly two lines means one header and one data row, so only
                                // index 1 is read. With any other count, every line from index 0
                                // on is processed and later rows overwrite earlier values. In a
                                // three-line file, the values of the last row remain.
                                if (lines.Count == 2)
                                { //Fremdanbieter mit Umbruch Datei ist in zwei Zeilen aufgeteilt!
                                    for (int j = 1; j < lines.Count; j++)
                                    {
                                        // A plain Split ignores quoting, so the positions from
                                        // dict_Firma match the data only as long as no value
                                        // contains a semicolon. Quotes are stripped from each
                                        // field afterwards.
                                        string[] fields = lines[j].Split(new char[] { ';' });

                                        // Each client field is set only when index.xml named that
                                        // column. Quotes are removed and trailing blanks trimmed,
                                        // so a value the client already had stays unchanged when
                                        // its column is missing.
                                        if (dict_Firma.TryGetValue("Firma", out int wert)) { Mandant.Mandantennummer = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Geschaeftsjahr", out wert)) { Mandant.Jahr = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Kurzbezeichnung", out wert)) { Mandant.Kurzbezeichnung = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Name", out wert)) { Mandant.Name1 = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Strasse", out wert)) { Mandant.Strasse = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Postleitzahl", out wert)) { Mandant.Plz = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Ort", out wert)) { Mandant.Ort = fields[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("UstID_Nr", out wert)) { Mandant.UstID = fields[wert].Replace("\"", "").TrimEnd(); }
                                        // Slashes are removed from the tax number, so 12/345/67890
                                        // becomes 1234567890.
                                        if (dict_Firma.TryGetValue("UVA_Nr", out wert)) { Mandant.SteuerNummer = fields[wert].Replace("\"", "").TrimEnd().Replace("/", String.Empty); }
                                        if (dict_Firma.TryGetValue("Hauswaehrung", out wert)) { Mandant.Hauswaehrung = fields[wert].Replace("\"", "").TrimEnd(); }
                                        // The date is expected as year-month-day separated by
                                        // hyphens. Part 0 becomes the year, part 1 the month and
                                        // part 2 the day, and WjBeginn is rebuilt in
                                        // day.month.year order. A value with fewer than three
                                        // parts throws, and the catch below reports it.
                                        if (dict_Firma.TryGetValue("GeschaeftsjahrBeginn", out wert))
                                        {
                                            string[] wjBeginn = fields[wert].Replace("\"", "").TrimEnd().Split(new char[] { '-' });
                                            Mandant.WjBeginnTag = wjBeginn[2];
                                            Mandant.WjBeginnMonat = wjBeginn[1];
                                            Mandant.WjBeginnJahr = wjBeginn[0];
                                            Mandant.WjBeginn = Mandant.WjBeginnTag + "." + Mandant.WjBeginnMonat + "." + Mandant.WjBeginnJahr;
                                        }
                                        // The end of the business year is split and rebuilt in the
                                        // same way as the start, from year-month-day into
                                        // day.month.year.
                                        if (dict_Firma.TryGetValue("GeschaeftsjahrEnde", out wert))
                                        {
                                            string[] wjEnde = fields[wert].Replace("\"", "").TrimEnd().Split(new char[] { '-' });
                                            Mandant.WjEndeTag = wjEnde[2];
                                            Mandant.WjEndeMonat = wjEnde[1];
                                            Mandant.WjEndeJahr = wjEnde[0];
                                            Mandant.WjEnde = Mandant.WjEndeTag + "." + Mandant.WjEndeMonat + "." + Mandant.WjEndeJahr;
                                        }
                                    }
                                }
                                else
                                {
                                    // This branch extracts the same fields as the two-line branch,
                                    // column for column. A maintainer changing one branch must
                                    // change the other as well.
                                    for (int j = 0; j < lines.Count; j++)
                                    {
                                        String[] Satz = lines[j].Split(new char[] { ';' });

                                        if (dict_Firma.TryGetValue("Firma", out int wert)) { Mandant.Mandantennummer = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Geschaeftsjahr", out wert)) { Mandant.Jahr = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Kurzbezeichnung", out wert)) { Mandant.Kurzbezeichnung = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Name", out wert)) { Mandant.Name1 = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Strasse", out wert)) { Mandant.Strasse = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Postleitzahl", out wert)) { Mandant.Plz = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Ort", out wert)) { Mandant.Ort = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("UstID_Nr", out wert)) { Mandant.UstID = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        // Here the slashes are removed before trimming, the
                                        // reverse of the two-line branch; both give the same
                                        // result, because only the trailing blanks are trimmed.
                                        if (dict_Firma.TryGetValue("UVA_Nr", out wert)) { Mandant.SteuerNummer = Satz[wert].Replace("\"", "").Replace("/", String.Empty).TrimEnd(); }
                                        if (dict_Firma.TryGetValue("Hauswaehrung", out wert)) { Mandant.Hauswaehrung = Satz[wert].Replace("\"", "").TrimEnd(); }
                                        if (dict_Firma.TryGetValue("GeschaeftsjahrBeginn", out wert))
                                        {
                                            string[] wjBeginn = Satz[wert].Replace("\"", "").TrimEnd().Split(new char[] { '-' });
                                            Mandant.WjBeginnTag = wjBeginn[2];
                                            Mandant.WjBeginnMonat = wjBeginn[1];
                                            Mandant.WjBeginnJahr = wjBeginn[0];
                                            Mandant.WjBeginn = Mandant.WjBeginnTag + "." + Mandant.WjBeginnMonat + "." + Mandant.WjBeginnJahr;
                                        }
                                        if (dict_Firma.TryGetValue("GeschaeftsjahrEnde", out wert))
                                        {
                                            string[] wjEnde = Satz[wert].Replace("\"", "").TrimEnd().Split(new char[] { '-' });
                                            Mandant.WjEndeTag = wjEnde[2];
                                            Mandant.WjEndeMonat = wjEnde[1];
                                            Mandant.WjEndeJahr = wjEnde[0];
                                            Mandant.WjEnde = Mandant.WjEndeTag + "." + Mandant.WjEndeMonat + "." + Mandant.WjEndeJahr;
                                        }
                                    }
                                }

                                // The folder of the client file is stored as the source path.
                                // Provider is the last dot-separated part of NameDerKlasse, which
                                // is the full type name, so the namespace is dropped.
                                Mandant.PathOriginalFibu = fileInfo.DirectoryName;
                                Mandant.Provider = NameDerKlasse.Split('.').Last();
                                break;
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // This block derives key ledger accounts and the lengths of account numbers. Any
                // exception inside it, for example a non-numeric number in a matched row, ends the
                // block silently, so SkrParameter or Personen_Laengen may never run.
                try
                {
                    List<string> mappen = new List<string>();
                    List<string> listeMain = new List<string>();
                    List<int> detailsLaengen = new List<int>();
                    List<int> listeDeb = new List<int>();
                    List<int> listeKred = new List<int>();

                    // Only the first sachkonto.csv found in the tree is used.
                    mappen = System.IO.Directory.EnumerateFiles(PathZeitraum, "sachkonto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (mappen.Count > 0)
                    {
                        // These positions are fixed, unlike the index.xml lookup: column 1 holds
                        // the account number and column 2 the description, whatever index.xml
                        // says.
                        int posInhalt = 2;
                        int posKonto = 1;

                        // Each variable stays an empty string when no row matches its description
                        // prefix, and SkrParameter receives that empty value.
                        string strKassenkonto = string.Empty;
                        string strgeldtr = string.Empty;
                        string strkasse = string.Empty;
                        string strForderungen = string.Empty;
                        string strEdv = string.Empty;
                        string strSaldenvortrag = string.Empty;
                        string strkreditoren = string.Empty;

                        listeMain = System.IO.File.ReadAllLines(mappen[0], encoding).ToList();

                        // Every search starts at index 1 to skip the header, and the first row
                        // whose lower-cased description starts with the prefix wins. For example,
                        // a description "Bank Hauptkonto" matches "bank".
                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                strgeldtr = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                // The round trip through Int64 removes leading zeros, so
                                // "00001200" becomes "1200". A non-numeric number throws and ends
                                // the whole block.
                                strgeldtr = Convert.ToString(Convert.ToInt64(strgeldtr));
                                break;
                            }
                        }

                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            // The account for receivables is the first row whose description
                            // starts with "forderungen aus".
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                strForderungen = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strForderungen = Convert.ToString(Convert.ToInt64(strForderungen));
                                break;
                            }
                        }
                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            // The row starting with "geldtransit" fills strkasse, and the row
                            // starting with "kasse" fills strKassenkonto. The argument order
                            // passed to SkrParameter below depends on this pairing, so the names
                            // must not be swapped.
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                strkasse= listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strkasse= Convert.ToString(Convert.ToInt64(strkasse));
                                break;
                            }
                        }
                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                strKassenkonto = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strKassenkonto = Convert.ToString(Convert.ToInt64(strKassenkonto));
                                break;
                            }
                        }

                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            // The first row whose description starts with "edv" supplies strEdv.
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                strEdv = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strEdv = Convert.ToString(Convert.ToInt64(strEdv));
                                break;
                            }
                        }
                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            // The prefix contains an umlaut and a comma. It matches only when the
                            // file was decoded with a code page that maps the umlaut correctly,
                            // otherwise strSaldenvortrag stays empty.
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                strSaldenvortrag = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strSaldenvortrag = Convert.ToString(Convert.ToInt64(strSaldenvortrag));
                                break;
                            }
                        }
                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            // The payables account comes from the first row starting with
                            // "verbindlichkeiten aus" and is passed to SkrParameter as
                            // strkreditoren.
                            if (listeMain[j].Split(';').ElementAt(posInhalt).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                strkreditoren = listeMain[j].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                strkreditoren = Convert.ToString(Convert.ToInt64(strkreditoren));
                                break;
                            }
                        }


                        // SkrParameter receives all seven numbers, with an empty string for each
                        // search that found nothing. The length type is marked as determined only
                        // when LaengeSachkonten is non-empty afterwards.
                        Mandant.SkrParameter(Mandant, strgeldtr, strForderungen, strkasse, strKassenkonto, strEdv, strSaldenvortrag, strkreditoren);
                        if (!string.IsNullOrEmpty(Mandant.LaengeSachkonten)) { Mandant.Art_Laenge_Sachkonten = "ermittelt"; }
                    }

                    listeDeb = new List<int>();
                    listeKred = new List<int>();

                    // Only the first personenkonto.csv is used. Column 2 holds the kind, "0" for a
                    // customer and "1" for a supplier, and column 1 holds the account number; rows
                    // of any other kind are ignored.
                    mappen = Directory.EnumerateFiles(PathZeitraum, "personenkonto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (mappen.Count > 0)
                    {
                        listeMain = File.ReadAllLines(mappen[0], encoding).ToList();

                        for (int j = 1; j < listeMain.Count; j++)
                        {
                            if (listeMain[j].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Equals("0"))
                            {   //Debitor
                                string valueString = listeMain[j].Split(';').ElementAt(1).Replace("\"", string.Empty);

                                double valueDouble;
                                // Parsing as double and printing again drops leading zeros, so
                                // "0010005" becomes 10005 and records length 5. Values that do not
                                // parse add no length at all.
                                if (Double.TryParse(valueString, out valueDouble))
                                {
                                    valueString = valueDouble.ToString();
                                    detailsLaengen.Add(valueString.Length);
                                    listeDeb.Add(valueString.Length);
                                }
                            }
                            else if (listeMain[j].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Equals("1"))
                            {   //Kreditor
                                // Supplier lengths are collected the same way as customer lengths.
                                // They go into both listeKred and the combined detailsLaengen.
                                string valueString = listeMain[j].Split(';').ElementAt(1).Replace("\"", string.Empty);

                                double valueDouble;
                                if (Double.TryParse(valueString, out valueDouble))
                                {
                                    valueString = valueDouble.ToString();
                                    detailsLaengen.Add(valueString.Length);
                                    listeKred.Add(valueString.Length);
                                }
                            }
                        }

                        // Personen_Laengen evaluates the collected lengths. If it leaves Result
                        // false, the client is rejected here and the dtb_mandant2 lookup is
                        // skipped.
                        Mandant.Personen_Laengen(Mandant, listeDeb, listeKred, detailsLaengen);
                        if (!Mandant.Result)
                        {
                            Mandant.Mandantennummer = String.Empty;
                            MandantList.Add(Mandant);
                            return MandantList;
                        }
                    }


                    
                    // The length type for person accounts is marked only when LaengePersonenkonten
                    // was set, which can also happen when personenkonto.csv was not found.
                    if (!string.IsNullOrEmpty(Mandant.LaengePersonenkonten)) { Mandant.Art_Laenge_Personenkonten = "ermittelt"; }
                    mappen.Clear(); listeMain.Clear(); detailsLaengen.Clear();
                }
                catch (Exception ex) { }
            }


            // A stored dtb_mandant2.csv anywhere in the tree is handed to
            // MandantenstammGespeichert. This runs for every path that did not return early,
            // including a folder that failed the manual check.
            liste = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (liste.Count > 0) { Mandant.MandantenstammGespeichert(Mandant, liste); }


            MandantList.Add(Mandant);
            return MandantList;
        }


        /// <summary>
        /// Chooses the import path by whether a sachkonto.csv exists anywhere under Path_Import. If
        /// it does, the GDPdU readers run; otherwise the older fbexp files are read. All results
        /// are added to the lists of thirdPartyProvidersImport, and kontenrahmen_Neu is not used in
        /// this method.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileInfo;
            Boolean sachKontenInfo = false;
            List<String> liste = new List<String>();

            liste = Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories).ToList();
            for (int i = 0; i < liste.Count; i++)
            {
                fileInfo = new FileInfo(liste[i]);
                if (fileInfo.Name.ToLower().Equals("sachkonto.csv")) { sachKontenInfo = true; break; }
            }
            if (sachKontenInfo)
            {
                string fileSachkonto = string.Empty;
                string filePersonenkonto = string.Empty;
                string fileBuchungenDebitoren = string.Empty;
                string fileBuchungenKreditoren = string.Empty;
                string fileBuchungenSachkonto = string.Empty;

                foreach (String fileNamePath in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
                {
                    fileInfo = new FileInfo(fileNamePath);
                    string fileName = fileInfo.Name.ToLower();
                    // If several files share a name in different subfolders, each match overwrites
                    // the path, so the last one enumerated is used.
                    if (fileName.Equals("sachkonto.csv")) { fileSachkonto = fileInfo.FullName; }
                    else if (fileName.Equals("personenkonto.csv")) { filePersonenkonto = fileInfo.FullName; }
                    else if (fileName.Equals("debitorenbuchungen.csv")) { fileBuchungenDebitoren = fileInfo.FullName; }
                    else if (fileName.Equals("kreditorenbuchungen.csv")) { fileBuchungenKreditoren = fileInfo.FullName; }
                    else if (fileName.Equals("sachbuchungen.csv")) { fileBuchungenSachkonto = fileInfo.FullName; }
                }

                try
                {   
                    // This must run before any Neu or NEU reader. Without index.xml the column
                    // dictionaries stay empty, every reader finds no "Kontonummer" column, and all
                    // lines are skipped without a message.
                    DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
                }
                catch (Exception) { }

                // Ledger accounts are read first. PersonenkontenNeu then rebuilds
                // kontenrahmen_Alt.dictSkipkonten before the posting readers make their
                // SkipKonto_Check calls.
                if (faktoren.Chk_Sachkonten && !string.IsNullOrEmpty(fileSachkonto)) { SachkontenNeu(fileSachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                
                // Either flag loads both customers and suppliers, because PersonenkontenNeu sorts
                // each row by its kind and does not consult these flags.
                if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                {
                    if (!string.IsNullOrEmpty(filePersonenkonto)) { PersonenkontenNeu(filePersonenkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                }
                
                // All three posting readers append to the same ListeBuchung in this order:
                // customer postings, supplier postings, then ledger postings.
                if (faktoren.Chk_Buchungen && !string.IsNullOrEmpty(fileBuchungenDebitoren)) { KontenblaetterDebitorenNEU(fileBuchungenDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                if (faktoren.Chk_Buchungen && !string.IsNullOrEmpty(fileBuchungenKreditoren)) { KontenblaetterKreditorenNEU(fileBuchungenKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                if (faktoren.Chk_Buchungen && !string.IsNullOrEmpty(fileBuchungenSachkonto)) { KontenblaetterNEU(fileBuchungenSachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            }
            else
            {
                // In the older layout, the three posting files are concatenated into one list, and
                // each file still contains its own header line. KontenblattAlt skips only the
                // first line by index and removes the other headers by their content.
                List<String> listeOriginalSachkonten = new List<string>();
                List<String> listeOriginalPersonenkonten = new List<string>();
                List<String> listeOriginalBuchungen = new List<String>();

                foreach (String fileNamePath in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
                {
                    fileInfo = new FileInfo(fileNamePath);
                    string fileName = fileInfo.Name.ToLower();

                    if (fileName.Equals("fbexpsac.csv"))
                    {
                        // The contents of a matching file replace the list, so with several
                        // fbexpsac.csv files only the last one read remains.
                        if (faktoren.Chk_Sachkonten)
                        {
                            string pathDatenFile = fileInfo.FullName;
                            try { listeOriginalSachkonten = File.ReadAllLines(pathDatenFile, encoding).ToList(); }
                            catch (Exception) { MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                        }
                    }
                    else if (fileName.Equals("fbexpper.csv"))
                    {
                        // In this path, person accounts are loaded when either Chk_Debitoren or
                        // Chk_Kreditoren is set.
                        if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                        {
                            string pathDatenFile = fileInfo.FullName;
                            try { listeOriginalPersonenkonten = File.ReadAllLines(pathDatenFile, encoding).ToList(); }
                            catch (Exception) { MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Personenkonten", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                        }
                    }

                    else if (fileName.Equals("fbexpdbu.csv"))
                    {
                        if (faktoren.Chk_Buchungen)
                        {
                            string pathDatenFile = fileInfo.FullName;
                            // Posting lines are appended rather than replaced. A locked file only
                            // shows a message, and its lines are missing from the import.
                            try { listeOriginalBuchungen.AddRange(File.ReadAllLines(pathDatenFile, encoding).ToList()); }
                            catch (Exception) { MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                        }
                    }
                    else if (fileName.Equals("fbexpkbu.csv"))
                    {
                        if (faktoren.Chk_Buchungen)
                        {
                            string pathDatenFile = fileInfo.FullName;
                            try { listeOriginalBuchungen.AddRange(File.ReadAllLines(pathDatenFile, encoding).ToList()); }
                            catch (Exception) { MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                        }
                    }
                    else if (fileName.Equals("fbexpsbu.csv"))
                    {
                        if (faktoren.Chk_Buchungen)
                        {
                            string pathDatenFile = fileInfo.FullName;
                            try { listeOriginalBuchungen.AddRange(File.ReadAllLines(pathDatenFile, encoding).ToList()); }
                            catch (Exception) { MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                        }
                    }
                }

                // All three readers run even when their list is empty; they then add nothing and
                // only sort the existing lists.
                SachkontenAlt(listeOriginalSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                PersonenkontenAlt(listeOriginalPersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                KontenblattAlt(listeOriginalBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Rebuilds the name-to-position maps for firma.csv and the five account and posting files
        /// from the first index.xml found under Path_Import. All maps are cleared or replaced
        /// first, so a failed run leaves empty or partly filled maps and never stale ones.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            string inxXmlFile = "index.xml";

            dict_Firma.Clear();

            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<String, int>();

            List<string> liste = new List<string>();

            liste = Directory.EnumerateFiles(faktoren.Path_Import, inxXmlFile.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (liste.Count > 0)
            {
                // A DirectoryInfo built on the file path has the containing folder as its Parent.
                // That folder is combined with the fixed name again to load index.xml.
                DirectoryInfo directoryInfo = new DirectoryInfo(liste.First());
                directoryInfo = directoryInfo.Parent;
                if (File.Exists(Path.Combine(directoryInfo.FullName, inxXmlFile)))
                {
                    XmlDocument xmldoc = new XmlDocument();
                    try
                    {
                        xmldoc.Load(Path.Combine(directoryInfo.FullName, inxXmlFile));
                        // Every Table element anywhere under a Media element is examined, and the
                        // one whose URL contains a given file name defines that file's columns.
                        // The match uses Contains on the lower-cased URL, so a path prefix in the
                        // URL still matches.
                        foreach (XmlNode node in xmldoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // SelectSingleNode returns null when a Table has no URL element. The
                            // property access then throws outside the per-table handlers, and the
                            // whole load ends with the index.xml error message.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("debitorenbuchungen.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Positions are counted in document order of the
                                    // VariableLength children. The first named child gets position
                                    // 0, and a position is assigned only after a name was read.
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element throws on InnerText
                                            // and is skipped without advancing pos. As a result,
                                            // pos counts only named columns and matches the column
                                            // order of the CSV.
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // A duplicate column name makes Add throw. The outer catch
                                        // then moves on to the next Table, so every column after
                                        // the duplicate is missing from this map.
                                        thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Customer and supplier posting tables are mapped the same way into
                            // their own dictionaries, so a change to one mapping block must be
                            // repeated in the others.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("kreditorenbuchungen.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The ledger posting table fills Dict_Buchungen_Sachkonten, which
                            // KontenblaetterNEU reads by name.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("sachbuchungen.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The ledger account table fills Dict_Sachkonten. Its "Kontonummer"
                            // entry decides whether SachkontenNeu reads any row at all.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("sachkonto.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The person account table fills Dict_Personenkonten, which
                            // PersonenkontenNeu reads for number, kind, address and collective
                            // account.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("personenkonto.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        thirdPartyProvidersImport.Dict_Personenkonten.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The client table fills the private dict_Firma, which only
                            // MandantenstammAusWirtschaftsjahr reads.
                            if (node.SelectSingleNode("URL").InnerText?.ToLower().Contains("firma.csv") ?? false)
                            {
                                var nodeList = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int pos = 0;
                                    foreach (XmlNode var in nodeList.ChildNodes)
                                    {
                                        Datenfeld dataField = new Datenfeld();
                                        try
                                        {
                                            dataField.Feld = var.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        dict_Firma.Add(dataField.Feld, pos);
                                        pos++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure to load or read index.xml shows this message, and the method
                        // returns with whatever maps were built so far. Despite the wording, the
                        // caller goes on and the readers then skip every line whose columns are
                        // unknown.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                { MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error); }

                liste.Clear();
            }
        }


        /// <summary>
        /// Reads ledger accounts from the older layout with fixed positions: column 1 holds the
        /// number and column 3 the description. The first line is treated as the header. Converted
        /// accounts go to ListeStammSachkonten, and accounts with a dot in their converted number
        /// also produce an Unterkonto.
        /// </summary>
        private void SachkontenAlt(List<string> listeOriginalSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {   //Sachkonten

            for (int i = 1; i < listeOriginalSachkonten.Count; i++)
            {
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                String[] Satz;
                StringReader stringReader;
                try
                {
                    // Each line is parsed on its own with quote handling. If TextFieldParser
                    // rejects the quoting, the line is parsed again with quotes taken literally,
                    // and the Replace calls below strip the quotes instead.
                    stringReader = new StringReader(listeOriginalSachkonten[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = true;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalSachkonten[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = false;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Convert.ToInt64 drops leading zeros, so "0001200" becomes "1200". A
                    // non-numeric number throws, and ErrorResult decides whether to go on.
                    sachkonto.AltKonto = Convert.ToInt64(Satz[1].Replace("\"", "").TrimEnd()).ToString();

                    double valueKonto;
                    if (Double.TryParse(sachkonto.AltKonto, out valueKonto)) { sachkonto.AltKonto = valueKonto.ToString(); }
                    
                    // The converted number must parse as a number. Without a chart-of-accounts
                    // change, an unparsable result sends the account to the hint list as rejected;
                    // with a change active, the account is dropped without a hint.
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    if (!Double.TryParse(sachkonto.KONTO, out _))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        { //Konverter z.B Sachkonto 0001 im Account sind nicht vorhanden, sollen aber konvertiert werden                                
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv == true) { continue; }//Konverter z.B. Sachkonto 0002 sind im Account vorhanden, sollen aber nicht konvertiert werden
                    }

                    sachkonto.KURZBEZ = Satz[3].Replace("\"", "").TrimEnd();
                    sachkonto.BEZEICHNUNG = Satz[3].Replace("\"", "").TrimEnd();
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // A dot in the converted number marks a sub-account. "1200.5" keeps KONTO
                    // "1200", passes "5" together with the description to the Unterkonto, and
                    // clears the main account's descriptions.
                    string[] konto = sachkonto.KONTO.Split(new Char[] { '.' });
                    if (konto.Length > 1)
                    {   //Dann ist das ein Unterkonto!

                        sachkonto.KONTO = konto[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, konto[1], sachkonto.BEZEICHNUNG, konto[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    if (Double.TryParse(sachkonto.KONTO, out _))
                    {   //ermittelt die Länge des jeweiligen Kontos aus der Konvertertabelle
                        // Sachkonto_Nummern_Erweitern runs only for numeric account numbers.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    
                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // The sub-account is added only when UnterkontoSachkontoErmitteln set
                    // SATZARTUKTO to "UK".
                    if (unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto); }
                }
                catch (Exception ex)
                {
                    // ErrorResult receives the line index. OK skips the line, while any other
                    // answer leaves the method, also skipping the sorting below.
                    if (sachkonto.ErrorResult(ex, i).ToString() == "OK") { continue; }
                    return;
                }
            }
            try
            {
                // Sorting converts every KONTO to Int64; a non-numeric one throws, and the lists
                // stay unsorted after the message.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO)).ToList();
            }
            catch (Exception ex_1) { MessageBox.Show(ex_1.Message, "Hinweis Sortieren Sachkonten"); }
        }

        /// <summary>
        /// Reads person accounts from the older layout with fixed columns: 1 number, 2 kind, 3 to 5
        /// names, 6 postcode, 7 street, 8 city, 10 country name and 12 VAT ID. Rows whose kind is
        /// "debitor", ignoring case, become customers, and all others become suppliers. No prefix
        /// is applied in this path.
        /// </summary>
        private void PersonenkontenAlt(List<string> listeOriginalPersonenkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {   //Personenkonten
            for (int i = 1; i < listeOriginalPersonenkonten.Count; i++)
            {
                Personenkonto personenkonto = new Personenkonto();

                String[] Satz;
                StringReader stringReader;
                try
                {
                    stringReader = new StringReader(listeOriginalPersonenkonten[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = true;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalPersonenkonten[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = false;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.AltKonto = Convert.ToInt64(Satz[1].Replace("\"", "").TrimEnd()).ToString();
                    
                    double valueKonto;
                    if (Double.TryParse(personenkonto.AltKonto, out valueKonto)) { personenkonto.AltKonto = valueKonto.ToString(); }
                    
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (!Double.TryParse(personenkonto.KONTO, out _))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        { //Konverter z.B Sachkonto 0001 im Account sind nicht vorhanden, sollen aber konvertiert werden                                
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                            
                        }
                        else if (faktoren.KrWechselAktiv == true) { continue; }//Konverter z.B. Sachkonto 0002 sind im Account vorhanden, sollen aber nicht konvertiert werden
                    }

                    // A multiplier above 1 scales the converted number, so 10005 with a multiplier
                    // of 10 becomes 100050. The range check below then uses the scaled value.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The number must lie between Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Kreditoren
                    // inclusive. Outside that range the user is asked: OK records the account as a
                    // hint and goes on, while any other answer stops the reader without sorting.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                        { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto); continue; }
                        return;
                    }

                    personenkonto.PersonenArt = Satz[2].Replace("\"", "").TrimEnd();
                    personenkonto.BEZEICHNUNG = Satz[3].Replace("\"", "").TrimEnd();
                    personenkonto.BEZEICHNUNG2 = Satz[4].Replace("\"", "").TrimEnd();
                    personenkonto.KURZBEZ = Satz[5].Replace("\"", "").TrimEnd();
                    personenkonto.PLZ = Satz[6].Replace("\"", "").TrimEnd();
                    personenkonto.STRASSE = Satz[7].Replace("\"", "").TrimEnd();
                    personenkonto.ORT = Satz[8].Replace("\"", "").TrimEnd();
                    personenkonto.Landname = Satz[10].Replace("\"", "").TrimEnd();
                    personenkonto.USTID = Satz[12].Replace("\"", "").TrimEnd();

                    
                    // The kind text is compared ignoring case. An empty or unexpected kind puts
                    // the account among the suppliers.
                    if (personenkonto.PersonenArt.ToLower() == "debitor")
                    {   //OK Debitor
                        personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {   //OK Kreditor
                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, i).ToString() == "OK") {; continue; }
                    return;
                }
            }
            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO)).ToList();
            }
            catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten"); }
        }

        /// <summary>
        /// Reads postings from the concatenated older posting files with fixed columns: 1 account,
        /// 3 date, 4 voucher, 5 record number, 9 marker, 11 contra account, 13 type, 14 side, 16
        /// amount, 26 tax and 53 text. Rows are skipped in order for header, skip account,
        /// rejection, clearing, zero amount and own-work text before a Buchung is added.
        /// </summary>
        private void KontenblattAlt(List<string> listeOriginalBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 1; i < listeOriginalBuchungen.Count; i++)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                String[] Satz;
                StringReader stringReader;
                try
                {
                    stringReader = new StringReader(listeOriginalBuchungen[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = true;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalBuchungen[i]);
                    TextFieldParser myReader = new TextFieldParser(stringReader);
                    myReader.Delimiters = new string[] { ";" };
                    myReader.TextFieldType = FieldType.Delimited;
                    myReader.HasFieldsEnclosedInQuotes = false;
                    Satz = myReader.ReadFields();
                    myReader.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // This removes the header lines that the second and third posting file brought
                    // along, provided their first column contains "Firma".
                    if (Satz[0].Contains("Firma")) { continue; };
                    buchung.BELEGNR = Satz[4].Replace("\"", "").TrimEnd();
                    buchung.SortNumber = buchung.BELEGNR;

                    // BELEGNR2 copies the voucher number only when faktoren.ZalvoVo, ignoring
                    // case, equals one specific target name.
                    if (faktoren.ZalvoVo.ToLower() == "addison") { buchung.BELEGNR2 = buchung.SortNumber.ToString(); }

                    buchung.Buchungssatznummer = Satz[5].Replace("\"", "").TrimEnd();
                    buchung.AltKonto = Convert.ToInt64(Satz[1].Replace("\"", "").TrimEnd()).ToString();
                    
                    double valueKonto;
                    if (Double.TryParse(buchung.AltKonto, out valueKonto)) { buchung.AltKonto = valueKonto.ToString(); }
                    
                    Boolean SkipKonto;
                    // The skip check receives the number in its Int64 form when the number is
                    // numeric, and the raw text otherwise.
                    if (Double.TryParse(buchung.AltKonto, out _)){ SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); } else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }                        
                    if (SkipKonto) { continue; }//SkipKonto

                    // Ermitteln_Konto resolves the target account and may fill the Unterkonto. A
                    // posting it marks as Abgelehnt goes to the hint list instead of ListeBuchung.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }

                    // The date is expected as eight digits with no separators: characters 0 to 3
                    // are the year, 4 and 5 the month, and 6 and 7 the day. A shorter value throws
                    // and goes to ErrorResult.
                    string jahr = Satz[3].Replace("\"", "").TrimEnd().Substring(0, 4);
                    string monat = Satz[3].Replace("\"", "").TrimEnd().Substring(4, 2);
                    string tag = Satz[3].Replace("\"", "").TrimEnd().Substring(6, 2);

                    buchung.BELEGDATUM = tag + "." + monat + "." + jahr;
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    // Here the calendar month of the voucher date serves directly as WjMonat.
                    // BuchungsMonat turns it into the booking date, and the calendar month and
                    // year are read back from that date.
                    buchung.WjMonat = Convert.ToInt32(monat);
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    // The contra account is normalised through Int64 to drop leading zeros.
                    // BU_FREIESFELD1 keeps this value before any balance-forward replacement
                    // below.
                    buchung.AltGegenkonto = Convert.ToInt64(Satz[11].Replace("\"", "").TrimEnd()).ToString();
                    if (string.IsNullOrEmpty(buchung.AltGegenkonto)) { buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto; 

                    // For opening-balance rows, the contra account is chosen by the range of the
                    // unconverted account. For example, with Neu_Skr_Von_Debitoren 10000 and
                    // Neu_Skr_Von_Kreditoren 70000, account 12345 gets Alt_Skr_Sv_Deb, 70001 gets
                    // Alt_Skr_Sv_Kred, and 4400 keeps its contra account.
                    if (Satz[9].Replace("\"", "").TrimEnd() == "SALDENVORTRAG")
                    {
                        if (Convert.ToDouble(buchung.AltKonto) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToDouble(buchung.AltKonto) < faktoren.Neu_Skr_Von_Kreditoren)
                        { buchung.AltGegenkonto = faktoren.Alt_Skr_Sv_Deb.ToString(); }
                        else if (Convert.ToDouble(buchung.AltKonto) >= faktoren.Neu_Skr_Von_Kreditoren)
                        { buchung.AltGegenkonto = faktoren.Alt_Skr_Sv_Kred.ToString(); }
                        else { buchung.AltGegenkonto = buchung.AltGegenkonto; }
                    }

                    // Open-item clearing rows are dropped before the amount is read.
                    if (Satz[13].Replace("\"", "").TrimEnd() == "OP-Verrechnung") continue;

                    // The side text decides where the unsigned amount goes: "haben", ignoring
                    // case, fills BetragHaben, and any other text fills BetragSoll. BETRAG itself
                    // keeps the exported value and is parsed with the current culture.
                    buchung.BetragVorzeichen = Satz[14].Replace("\"", "").TrimEnd();
                    buchung.BETRAG = Convert.ToDouble(Satz[16].Replace("\"", "").TrimEnd());

                    if (buchung.BetragVorzeichen.ToLower() == "haben")
                    { buchung.BetragHaben = buchung.BETRAG; }
                    else
                    { buchung.BetragSoll = buchung.BETRAG; }

                    // Zero amounts are dropped after the sides were set, so they never reach
                    // ListeBuchung.
                    if (buchung.BETRAG == 0) { continue; }

                    // Semicolons in the text become spaces. Rows whose text contains
                    // EIGENLEISTUNG, with case significant, are dropped.
                    buchung.BUCHUNGSTEXT = Satz[53].Replace("\"", "").TrimEnd();
                    buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(";", " ");
                    if (buchung.BUCHUNGSTEXT.Contains("EIGENLEISTUNG")) { continue; }

                    // Every occurrence of "000,0000" is removed, so a zero rate becomes empty and
                    // stays empty. A value like "019,0000" is parsed with the current culture and
                    // rounded to "19".
                    buchung.BU_FREIESFELD2 = Satz[26].Replace("\"", "").Replace("000,0000", "");
                    if (buchung.BU_FREIESFELD2 != "") { buchung.BU_FREIESFELD2 = Math.Round(Convert.ToDouble(buchung.BU_FREIESFELD2), 2).ToString(); }

                    // KontenblattGegenkonto derives GEGENKONTO from the contra account and amount.
                    // It must yield a numeric GEGENKONTO, because the comparisons below convert it
                    // to Int64.
                    buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);

                    // A posting gets key "7", with its amount copied to BetragSaldovortrag, when
                    // either side is one of the three balance-forward accounts; all other postings
                    // get "4". Unlike the NEU readers, this path keeps BetragSoll and BetragHaben.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else { buchung.BUCHUNGSSL = "4"; }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // A non-OK answer ends the loop, but the postings already added stay in
                    // ListeBuchung.
                    if (buchung.ErrorResult(ex, i).ToString() == "OK") { continue; }
                    break;
                }
            }
        }

        #endregion Methoden

        private void SachkontenNeu(String pathSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;

            int i = 0;
            using (var reader = new StreamReader(pathSachkonten, encoding))
            {
                var currentLine = reader.ReadLine();
                // Every branch that continues must read the next line first; a continue without
                // ReadLine would loop forever on the same line.
                while (!String.IsNullOrEmpty(currentLine))
                {
                    if (i == 0)
                    {
                        i++;
                        currentLine = reader.ReadLine();
                    }
                    else
                    {
                        i++;
                        int position = 0;

                        Sachkonto sachkonto = new Sachkonto();
                        Unterkonto unterkonto = new Unterkonto();

                        String[] Satz;
                        try
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = true;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = false;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        try
                        {
                            sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            sachkonto.TypKonto = "S";

                            // Without a "Kontonummer" column, every row is skipped without a
                            // message.
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonummer", out position))
                            {
                                sachkonto.AltKonto = Satz[position].Replace("\"", "");

                                double valueKonto;
                                // The double round trip drops leading zeros, so "0001200" becomes
                                // "1200". Text that does not parse is passed on unchanged to the
                                // conversion.
                                if (Double.TryParse(sachkonto.AltKonto, out valueKonto)) { sachkonto.AltKonto = valueKonto.ToString(); }

                                sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                                // An unparsable converted number is handled as in the older
                                // layout. Without a chart change the account is rejected into the
                                // hint list; with a change active it is dropped silently.
                                if (!Double.TryParse(sachkonto.KONTO, out _))
                                {
                                    if (faktoren.KrWechselAktiv == false)
                                    { //Konverter z.B Sachkonto 0001 im Account sind nicht vorhanden, sollen aber konvertiert werden                                
                                        sachkonto.Abgelehnt = true;
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                        currentLine = reader.ReadLine();
                                        continue;
                                    }
                                    if (faktoren.KrWechselAktiv == true) { currentLine = reader.ReadLine(); continue; }//Konverter z.B. Sachkonto 0002 sind im Account vorhanden, sollen aber nicht konvertiert werden
                                }

                                sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            }
                            else
                            {
                                currentLine = reader.ReadLine();
                                continue;
                            }

                            // When both columns exist, Bezeichnung does not fill KURZBEZ; each
                            // field comes only from its own column.
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kurzbezeichnung", out position)) { sachkonto.KURZBEZ = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out position)) { sachkonto.BEZEICHNUNG = Satz[position].Replace("\"", ""); }


                            // As in the older layout, "1200.5" gives main account "1200" and
                            // sub-account "5", and the main account's descriptions are cleared.
                            string[] konto = sachkonto.KONTO.Split(new Char[] { '.' });
                            if (konto.Length > 1)
                            {   //Dann ist das ein Unterkonto!
                                sachkonto.KONTO = konto[0];
                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, konto[1], sachkonto.BEZEICHNUNG, konto[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }

                            if (Double.TryParse(sachkonto.KONTO, out _)) { sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren); }

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            if (unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto); }
                        }
                        catch (Exception ex)
                        {
                            // OK from ErrorResult reads the next line and goes on. Any other
                            // answer returns at once, leaving the lists without the duplicate
                            // removal and sorting below.
                            if (sachkonto.ErrorResult(ex, i).ToString() == "OK") { currentLine = reader.ReadLine(); continue; } return;
                        }

                        currentLine = reader.ReadLine();
                    }
                }
            }
            // Distinct removes entries that Sachkonto's equality treats as equal, before sorting.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList(); //Überflüssige
            
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account and then by sub-account number; both must
            // be numeric, or the sort throws.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

        }
        /// <summary>
        /// Streams personenkonto.csv and reads fields through Dict_Personenkonten. Each account is
        /// split by its kind into customers and suppliers. The method also rebuilds
        /// kontenrahmen_Alt.dictSkipkonten from the raw collective-account numbers it meets. Line
        /// handling, header skip and stop at an empty line work as in SachkontenNeu.
        /// </summary>
        private void PersonenkontenNeu(String pathPersonenkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;

            // Clearing here means the dictionary afterwards holds only the collective accounts of
            // this file, each added once with value 0.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            
            int i = 0; 
            using (var reader = new StreamReader(pathPersonenkonten, encoding))
            {
                var currentLine = reader.ReadLine();
                while (!String.IsNullOrEmpty(currentLine))
                {
                    if (i == 0)
                    {
                        i++;
                        currentLine = reader.ReadLine();
                    }
                    else
                    {
                        i++;
                        int position = 0;

                        Personenkonto personenkonto = new Personenkonto();

                        String[] Satz;
                        try
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = true;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = false;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        try
                        {
                            personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Kontonummer", out position))
                            {
                                personenkonto.AltKonto = Satz[position].Replace("\"", "");

                                double valueKonto;
                                if (Double.TryParse(personenkonto.AltKonto, out valueKonto)) { personenkonto.AltKonto = valueKonto.ToString(); }
                                
                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                
                                // A converted number of "0" drops the row without a hint.
                                if (personenkonto.KONTO == "0") { i++; currentLine = reader.ReadLine(); continue; }
                                if (!Double.TryParse(personenkonto.KONTO, out _))
                                {
                                    if (faktoren.KrWechselAktiv == false)
                                    { //Konverter z.B Sachkonto 0001 im Account sind nicht vorhanden, sollen aber konvertiert werden                                
                                        personenkonto.Abgelehnt = true;
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        currentLine = reader.ReadLine();
                                        continue;
                                    }
                                    else if (faktoren.KrWechselAktiv == true) { currentLine = reader.ReadLine(); continue; }//Konverter z.B. Sachkonto 0002 sind im Account vorhanden, sollen aber nicht konvertiert werden
                                }

                                // A multiplier above 1 scales the converted number, so 10005 times
                                // 10 gives 100050. This happens before the range check and before
                                // any prefix.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // The range check uses the unprefixed number and includes both
                                // ends. OK records a hint and moves on, while any other answer
                                // returns without sorting.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                    { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto); currentLine = reader.ReadLine(); continue; }
                                    return;
                                }
                            }
                            else
                            {
                                currentLine = reader.ReadLine();
                                continue;
                            }

                            // A kind of "0" makes a customer; any other value, including a blank
                            // one, makes a supplier. Without a "Kontenart" column, TypKonto keeps
                            // its initial value, and anything but "D" leads to the supplier list.
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Kontenart", out position)) 
                            {   
                                personenkonto.TypKonto = Satz[position].Replace("\"", ""); 
                                if (personenkonto.TypKonto == "0") { personenkonto.TypKonto = "D"; } else { personenkonto.TypKonto = "K"; } 
                            }
                            // The name column fills both the short and the full description.
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Name", out position)) 
                            { 
                                personenkonto.KURZBEZ = Satz[position].Replace("\"", ""); 
                                personenkonto.BEZEICHNUNG = Satz[position].Replace("\"", ""); 
                            }
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Postleitzahl", out position)) { personenkonto.PLZ = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Strasse", out position)) { personenkonto.STRASSE = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Ort", out position)) { personenkonto.ORT = Satz[position].Replace("\"", ""); }
                            // LandIsoCode is filled only when the country value is exactly two
                            // characters long.
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Land", out position))
                            { 
                                personenkonto.LAND = Satz[position].Replace("\"", "");
                                if (Satz[position].Replace("\"", "").Length == 2)
                                {
                                    personenkonto.LandIsoCode = Satz[position].Replace("\"", "");
                                }
                            }
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("UstID_Nr", out position)) { personenkonto.USTID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("UVA_Nr", out position)) { personenkonto.STEUERNUMMER = Satz[position].Replace("\"", ""); }
                            
                            // The raw collective account is registered in dictSkipkonten before
                            // conversion. The converted value then loses any sub-account part
                            // after a dot, so "1400.1" becomes "1400", and is widened by
                            // VerdichtungskontoErweitern.
                            if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Sammelkonto", out position))
                            {
                                personenkonto.VERDICHTKONTO = Satz[position].Replace("\"", "");
                                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO)) { kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0); }
                                personenkonto.VERDICHTKONTO= kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                
                                string[] verdichtung = personenkonto.VERDICHTKONTO.Split(new Char[] { '.' });
                                if (verdichtung.Length > 1) { personenkonto.VERDICHTKONTO = verdichtung[0]; }

                                if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                { personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren); }
                            }
                            
                            // The prefix is placed in front of the number as text after the range
                            // check. Prefix 1 and account 10005 give 110005, and the sorting below
                            // uses the prefixed value.
                            if (personenkonto.TypKonto == "D")
                            {
                                if (faktoren.Praefix_Personen_Voranstellen) { personenkonto.KONTO = faktoren.Praefix_Debitor + personenkonto.KONTO; }
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            }
                            else
                            {
                                if (faktoren.Praefix_Personen_Voranstellen) { personenkonto.KONTO = faktoren.Praefix_Kreditor + personenkonto.KONTO; }
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            }
                        }

                        catch (Exception ex)
                        {
                            // An exception goes to ErrorResult: OK reads the next line and goes
                            // on, while any other answer returns without sorting.
                            if (personenkonto.ErrorResult(ex, i).ToString() == "OK") { currentLine = reader.ReadLine(); continue; }
                            return;
                        }

                        currentLine = reader.ReadLine();
                    }
                }
            }
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }


        /// <summary>
        /// Streams sachbuchungen.csv and reads fields through Dict_Buchungen_Sachkonten. Each kept
        /// line becomes one Buchung in ListeBuchung. Line handling, header skip and stop at the
        /// first empty line work as in the account readers.
        /// </summary>
        private void KontenblaetterNEU(String pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
            
            int i = 0;
            using (var reader = new StreamReader(pathBuchungen, encoding))
            {
                var currentLine = reader.ReadLine();
                while (!String.IsNullOrEmpty(currentLine))
                {
                    if (i == 0)
                    {
                        i++;
                        currentLine = reader.ReadLine();
                    }
                    else
                    {
                        i++;
                        int position;

                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        String[] Satz;
                        String buchungsart = String.Empty;
                        try
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = true;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = false;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        try
                        {
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Kontonummer", out position))
                            {
                                buchung.AltKonto = Satz[position].Replace("\"", "");
                                
                                double valueKonto;
                                if (Double.TryParse(buchung.AltKonto, out valueKonto)) { buchung.AltKonto = valueKonto.ToString(); }
                                
                                Boolean SkipKonto;
                                // Skip accounts are tested on the normalised number before
                                // conversion, and a skipped row leaves no hint.
                                if (Double.TryParse(buchung.AltKonto, out _)){ SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); } else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }                                    
                                if (SkipKonto) { currentLine = reader.ReadLine(); continue; }//SkipKonto

                                // Ermitteln_Konto_Eindeutig_Sachkonten resolves the target account
                                // and may fill the Unterkonto. A rejected posting goes to the hint
                                // list.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); currentLine = reader.ReadLine(); continue; }
                            }
                            else
                            {
                                currentLine = reader.ReadLine();
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsart", out position)) { buchungsart = Satz[position].Replace("\"", ""); }
                            // For "sv" rows, ignoring case, the range of the converted account
                            // picks the balance-forward contra account. For example, with
                            // Bis_Sachkonten 9999 and a customer range of 10000 to 69999, account
                            // 12000 gets Neu_Skr_Sv_Deb. All other rows, and rows where the column
                            // is missing, get the clearing account and key "4".
                            if (buchungsart.ToLower() == "sv")
                            {
                                if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                                { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); buchung.BUCHUNGSSL = "7"; }
                            }
                            else { buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); buchung.BUCHUNGSSL = "4"; }
                            // The exported contra account only goes to BU_FREIESFELD1, with
                            // "diverse" removed. GEGENKONTO keeps the value chosen above.
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkonto", out position)) { buchung.AltGegenkonto = Satz[position].Replace("\"", "").Replace("diverse", string.Empty); buchung.BU_FREIESFELD1 = buchung.AltGegenkonto; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out position)) 
                            {
                                // The voucher date is parsed with the current culture and serves
                                // as both booking date and voucher date.
                                // ErmittelnWirtschaftJahresMonat places it relative to Wj_Beginn.
                                buchung.BUCHUNGSDATUMTAG = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString(); 
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString();
                                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnummer", out position)) { buchung.BELEGNR = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag_Soll", out position)) { buchung.BetragSoll = Convert.ToDouble(Satz[position].Replace("\"", "")); } 
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag_Haben", out position)) { buchung.BetragHaben = Convert.ToDouble(Satz[position].Replace("\"", "")); }

                            // The signed amount is debit minus credit, rounded to two places:
                            // debit 100 and credit 25.50 give 74.5, and credit 80 alone gives -80.
                            // A zero result drops the row.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                            if (buchung.BETRAG == 0) { currentLine = reader.ReadLine(); continue; }

                            // For balance-forward postings, the signed amount moves to
                            // BetragSaldovortrag and both sides are zeroed.
                            if (buchung.BUCHUNGSSL == "7")
                            {
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BetragSoll = 0; buchung.BetragHaben = 0;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Hauswaehrung", out position)) { buchung.WAEHRUNGSID= Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Kurs", out position)) { buchung.WKURS = Satz[position].Replace("\"", ""); }
                            // Euro amounts, with the currency compared ignoring case, carry
                            // neither a currency id nor a rate.
                            if (buchung.WAEHRUNGSID.ToLower() == "eur") { buchung.WAEHRUNGSID = string.Empty; buchung.WKURS = string.Empty; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungstext", out position)) { buchung.BUCHUNGSTEXT = Satz[position].Replace("\"", "").Replace(";", string.Empty); }
                            // A tax rate of exactly "0,000" becomes empty.
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Steuersatz", out position)) { buchung.BU_FREIESFELD2 = Satz[position].Replace("\"", ""); if (buchung.BU_FREIESFELD2 == "0,000") { buchung.BU_FREIESFELD2 = string.Empty; } }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Leistungsdatum", out position)) { buchung.LEISTUNGSDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString(); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("UstID_Nr", out position)) { buchung.BUCH_USTID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("TransaktionsNr", out position)) { buchung.Buchungssatznummer = Satz[position].Replace("\"", ""); }

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        }
                        catch (Exception ex)
                        {
                            if (buchung.ErrorResult(ex, i).ToString() == "OK") { currentLine = reader.ReadLine(); continue; }
                            // A non-OK answer from ErrorResult ends the file; the postings already
                            // added stay.
                            return;
                        }

                        currentLine = reader.ReadLine();
                    }
                }
            }    
        }
        /// <summary>
        /// Reads customer postings the same way as KontenblaetterNEU, but through
        /// Dict_Buchungen_Debitoren and the person-account resolution. The customer prefix is
        /// applied right after the rejection check.
        /// </summary>
        private void KontenblaetterDebitorenNEU(String pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
           
            int i = 0;
            using (var reader = new StreamReader(pathBuchungen, encoding))
            {
                var currentLine = reader.ReadLine();
                while (!String.IsNullOrEmpty(currentLine))
                {
                    if (i == 0)
                    {
                        i++;
                        currentLine = reader.ReadLine();
                    }
                    else
                    {
                        i++;
                        int position;

                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        String[] Satz;
                        String buchungsart = String.Empty;
                        try
                        {   //Standart HasFieldsEnclosedInQuotes = true => mit \"
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = true;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = false;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        try
                        {
                            buchung.MANDANT= faktoren.Mandant_Nummer_Neu;
                            
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Kontonummer", out position))
                            {
                                buchung.AltKonto = Satz[position].Replace("\"", "");
                                
                                double valueKonto;
                                if (Double.TryParse(buchung.AltKonto, out valueKonto)) {buchung.AltKonto = valueKonto.ToString(); }
                                
                                Boolean SkipKonto;
                                if (Double.TryParse(buchung.AltKonto, out _)) { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); } else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }                                    
                                if (SkipKonto) { currentLine = reader.ReadLine(); continue; }//SkipKonto

                                // Ermitteln_Konto_Eindeutig_Personenkonten resolves the account. A
                                // rejected posting goes to the hint list before any prefix is
                                // applied.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); currentLine = reader.ReadLine(); continue; }
                                
                                // The prefix is applied before the "sv" range test, so the ranges
                                // are compared with the prefixed number. For example, prefix 1 and
                                // account 10005 are tested as 110005.
                                if (faktoren.Praefix_Personen_Voranstellen) { buchung.KONTO = faktoren.Praefix_Debitor + buchung.KONTO; }
                            }
                            else
                            {
                                currentLine = reader.ReadLine();
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Buchungsart", out position)) { buchungsart = Satz[position].Replace("\"", ""); }
                            // The range test is the same as for ledger postings: at most
                            // Bis_Sachkonten gives the ledger balance-forward account, the
                            // customer range gives the customer one, and anything else gives the
                            // supplier one.
                            if (buchungsart.ToLower() == "sv")
                            {
                                if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                                { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); buchung.BUCHUNGSSL = "7"; }
                            }
                            else { buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); buchung.BUCHUNGSSL = "4"; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Gegenkonto", out position)) { buchung.AltGegenkonto = Satz[position].Replace("\"", "").Replace("diverse", string.Empty); buchung.BU_FREIESFELD1 = buchung.AltGegenkonto; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Belegdatum", out position)) 
                            {
                                buchung.BUCHUNGSDATUMTAG = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString();
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString();
                                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Belegnummer", out position)) { buchung.BELEGNR = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Betrag_Soll", out position)) { buchung.BetragSoll = Convert.ToDouble(Satz[position].Replace("\"", "")); } 
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Betrag_Haben", out position)) { buchung.BetragHaben = Convert.ToDouble(Satz[position].Replace("\"", "")); }

                            // The signed amount is debit minus credit, rounded to two places, and
                            // zero amounts are dropped before the currency and text fields are
                            // read.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                            if (buchung.BETRAG == 0) { currentLine = reader.ReadLine(); continue; }

                            if (buchung.BUCHUNGSSL == "7") { buchung.BetragSaldovortrag = buchung.BETRAG; buchung.BetragSoll = 0; buchung.BetragHaben = 0; }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Hauswaehrung", out position)) 
                            { buchung.WAEHRUNGSID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Kurs", out position)) { buchung.WKURS = Satz[position].Replace("\"", ""); }
                            if (buchung.WAEHRUNGSID.ToLower() == "eur") { buchung.WAEHRUNGSID = string.Empty; buchung.WKURS = string.Empty; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Buchungstext", out position)) { buchung.BUCHUNGSTEXT = Satz[position].Replace("\"", "").Replace(";", string.Empty); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Steuersatz", out position)) { buchung.BU_FREIESFELD2 = Satz[position].Replace("\"", ""); if (buchung.BU_FREIESFELD2 == "0,000") { buchung.BU_FREIESFELD2 = string.Empty; } }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Leistungsdatum", out position)) { buchung.LEISTUNGSDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString(); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("UstID_Nr", out position)) { buchung.BUCH_USTID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("TransaktionsNr", out position)) { buchung.Buchungssatznummer = Satz[position].Replace("\"", ""); }

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        }
                        catch (Exception ex)
                        {
                            if (buchung.ErrorResult(ex, i).ToString() == "OK") { currentLine = reader.ReadLine(); continue; }
                            return;
                        }

                        currentLine = reader.ReadLine();
                    }
                }
            }   
        }
        /// <summary>
        /// Reads supplier postings in the same way as the customer reader, through
        /// Dict_Buchungen_Kreditoren, and prepends the supplier prefix instead.
        /// </summary>
        private void KontenblaetterKreditorenNEU(String pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader stringReader;
           
            int i = 0;
            using (var reader = new StreamReader(pathBuchungen, encoding))
            {
                var currentLine = reader.ReadLine();
                while (!String.IsNullOrEmpty(currentLine))
                {
                    if (i == 0)
                    {
                        i++;
                        currentLine = reader.ReadLine();
                    }
                    else
                    {
                        i++;
                        Int32 position;

                        Buchung buchung = new Buchung();
                        Unterkonto unterkonto = new Unterkonto();

                        String[] Satz;
                        String buchungsart = String.Empty;
                        try
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = true;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        catch (Exception)
                        {
                            stringReader = new StringReader(currentLine);
                            TextFieldParser myReader = new TextFieldParser(stringReader);
                            myReader.Delimiters = new string[] { ";" };
                            myReader.TextFieldType = FieldType.Delimited;
                            myReader.HasFieldsEnclosedInQuotes = false;
                            Satz = myReader.ReadFields();
                            myReader.Dispose();
                            stringReader.Dispose();
                            stringReader = null;
                        }
                        try
                        {
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Kontonummer", out position))
                            {
                                buchung.AltKonto = Satz[position].Replace("\"", "");
                                
                                double valueKonto;
                                if (Double.TryParse(buchung.AltKonto, out valueKonto)) {buchung.AltKonto = valueKonto.ToString(); }
                                    
                                Boolean SkipKonto;
                                if (Double.TryParse(buchung.AltKonto, out _)){ SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); } else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); }                                    
                                if (SkipKonto) { currentLine = reader.ReadLine(); continue; }//SkipKonto
                                
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); currentLine = reader.ReadLine(); continue; }

                                // The supplier prefix also comes before the "sv" range test, so a
                                // prefixed number that rises above Bis_Debitoren gets the supplier
                                // balance-forward account.
                                if (faktoren.Praefix_Personen_Voranstellen) { buchung.KONTO = faktoren.Praefix_Kreditor + buchung.KONTO; }
                            }
                            else
                            {
                                currentLine = reader.ReadLine();
                                continue;
                            }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Buchungsart", out position)) { buchungsart = Satz[position].Replace("\"", ""); }
                            if (buchungsart.ToLower() == "sv")
                            {
                                if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                                { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); buchung.BUCHUNGSSL = "7"; }
                                else { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); buchung.BUCHUNGSSL = "7"; }
                            }
                            else { buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); buchung.BUCHUNGSSL = "4"; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Gegenkonto", out position)) { buchung.AltGegenkonto = Satz[position].Replace("\"", "").Replace("diverse", string.Empty); buchung.BU_FREIESFELD1 = buchung.AltGegenkonto; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Belegdatum", out position)) 
                            { 
                                buchung.BUCHUNGSDATUMTAG = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString();
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BELEGDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString();
                                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Belegnummer", out position)) { buchung.BELEGNR = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Betrag_Soll", out position)) { buchung.BetragSoll = Convert.ToDouble(Satz[position].Replace("\"", "")); } 
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Betrag_Haben", out position)) { buchung.BetragHaben = Convert.ToDouble(Satz[position].Replace("\"", "")); }

                            // As in the other posting readers, the amount is debit minus credit
                            // rounded to two places, and a zero amount skips the row.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                            if (buchung.BETRAG == 0) { currentLine = reader.ReadLine(); continue; }
                            
                            if (buchung.BUCHUNGSSL == "7") { buchung.BetragSaldovortrag = buchung.BETRAG; buchung.BetragSoll = 0; buchung.BetragHaben = 0; }

                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Hauswaehrung", out position)) { buchung.WAEHRUNGSID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Kurs", out position)) { buchung.WKURS = Satz[position].Replace("\"", ""); }
                            if (buchung.WAEHRUNGSID.ToLower() == "eur") { buchung.WAEHRUNGSID = string.Empty; buchung.WKURS = string.Empty; }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Buchungstext", out position)) { buchung.BUCHUNGSTEXT = Satz[position].Replace("\"", "").Replace(";", string.Empty); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Steuersatz", out position)) { buchung.BU_FREIESFELD2 = Satz[position].Replace("\"", ""); if (buchung.BU_FREIESFELD2 == "0,000") { buchung.BU_FREIESFELD2 = string.Empty; } }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Leistungsdatum", out position)) { buchung.LEISTUNGSDATUM = Convert.ToDateTime(Satz[position].Replace("\"", "")).ToShortDateString(); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("UstID_Nr", out position)) { buchung.BUCH_USTID = Satz[position].Replace("\"", ""); }
                            if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("TransaktionsNr", out position)) { buchung.Buchungssatznummer = Satz[position].Replace("\"", ""); }

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        }
                        catch (Exception ex)
                        {
                            // OK reads the next line and continues, while any other answer stops
                            // this file, keeping the postings already added.
                            if (buchung.ErrorResult(ex, i).ToString() == "OK") { currentLine = reader.ReadLine(); continue; }
                            return;
                        }

                        currentLine = reader.ReadLine();
                    }
                }
            }  
        }

    }
}
#pragma warning restore SYSLIB1045 // Konvertieren, um GeneratedRegexAttribute zu verwenden.
