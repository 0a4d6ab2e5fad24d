/*
 * Recognises a folder export made of a chart of accounts, single postings, period balances and an
 * index.xml, derives client master data from it, and converts its contents into the account,
 * posting, balance and open-item lists of a ThirdPartyProvidersImport. CanConvert checks only the
 * file names. MandantenstammAusWirtschaftsjahr reads client name, location and year from index.xml
 * and detects account lengths from kontenstamm.csv. DatenEinlesen drives the import: it locates
 * the CSV files and parses salden.csv into SaldenlisteDiamant, then calls DatenfelderErmitteln,
 * Verdichtungskonten, Konten, one posting builder chosen by Aufbereitung_Buchungssatz, Saldenliste
 * and OffenePosten in that order. The instance fields carry data between these steps: the cached
 * postings parse, the parsed balances, person-to-summary account pairs and account labels, and no
 * method of the class empties them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using Steuerschluessel = TelroVo.Toolbox.Common.Parameter.Steuerschluessel;
using Unterkonto = TelroVo.Toolbox.Common.Parameter.Unterkonto;
using SearchOption = System.IO.SearchOption;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for one export layout. Most members in the Interface region
    /// are get-only and return constants, so the host sees a fixed profile: asset accounting off,
    /// client data checked but not switchable, and postings, debtors, creditors, general ledger,
    /// open items and balance lists both enabled and checked.
    /// </summary>
    public class Diamant : IThirdPartyProvider
    {
        #region Interface
        public string Aufbereitungsart
        {
            get {return "BSL 4";}
        }
        /// <summary>
        /// This flag and the three properties after it are the only settable interface members; of
        /// the four, only encoding is read inside this class, and every file reader uses it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Automatically { get; set; }
        /// <summary>
        /// Code page 1252 is the Windows Western European single-byte code page. It decodes the
        /// chart of accounts during client detection, the balances file in DatenEinlesen and every
        /// file passed to Faktoren.PrepareData, so the label prefix with an umlaut in client
        /// detection only matches when the export uses this code page.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Reported as available; Buchungen copies cost centres and cost objects from the
        /// Kostenstelle and Kostentraeger columns and maps them through Dict_Kost1 and Dict_Kost2.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return true; }
        }
        /// <summary>
        /// Reported as unavailable; none of the readers in this class looks up a tax-key column.
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }
        /// <summary>
        /// Asset accounting is reported as neither enabled nor checked, and this class reads no
        /// asset file.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }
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
        /// Reported as not enabled but checked, so the client option is on and this profile offers
        /// no way to clear it.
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
        /// Open items are offered and preselected, but DatenEinlesen still picks up
        /// offene_posten.csv only when faktoren.Chk_OpListen is set.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get { return true; }
        }
        public bool chk_OpListen_Checked
        {
            get { return true; }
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
        /// <summary>
        /// Reported as off; this class reads only CSV files and index.xml.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }
        public bool FreieFelder
        {
            get { return false; }
        }
        public bool skipKonten_Standard
        {
            get { return false; }
        }
        /// <summary>
        /// All prefix switches report false and both prefix values report 0, so this profile offers
        /// no prefix for debtor or creditor numbers.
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
        /// Without an override in this class, ToString is object.ToString, which returns the
        /// namespace-qualified type name. Callers below split it at dots and keep the last segment,
        /// the bare class name, as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }
        /// <summary>
        /// The export is recognised only when all four files are present, compared by name without
        /// regard to case. Their folders do not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Expected names are lowercase, so each candidate's file name is lowercased before
            // comparing. Example: a path ending in Salden.CSV has Name Salden.CSV, lowercased to
            // salden.csv, which sets bSalden.
            var kontenstamm_name = "kontenstamm.csv";
            var buchung_ohne_kore_name = "buchungen_ohne_kore.csv";
            var salden_name = "salden.csv";
            var index_name = "index.xml";
            var bKontenstamm = false;
            var bBuchungen = false;
            var bSalden = false;
            var bIndex = false;
            // An empty sequence leaves every flag false and gives false. Extra files are ignored,
            // and a name seen twice only sets the same flag again.
            foreach (string file in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(file);
                if (fi.Name.ToLower().Equals(buchung_ohne_kore_name)) { bBuchungen = true; }
                if (fi.Name.ToLower().Equals(kontenstamm_name)) { bKontenstamm = true; }
                if (fi.Name.ToLower().Equals(salden_name)) { bSalden = true; }
                if (fi.Name.ToLower().Equals(index_name)) { bIndex = true; }
                
            }
            // The non-short-circuit & on bool yields true only when all four flags are true;
            // evaluating every operand has no side effect here.
            return bBuchungen & bKontenstamm & bSalden & bIndex;
        }
        /// <summary>
        /// A new list is built on every call, so a caller may change the returned list without
        /// affecting later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>()
            {
                "Diamant",
                "Candis"
            };
        }
        /// <summary>
        /// Compares ProviderName with each embedded name using ordinal string equality, so case and
        /// surrounding spaces matter; null or an unknown name returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var val = false;
            // The return value of this first call is not used.
            EmbeddedProvider();
            // The loop breaks at the first match; with two distinct names the result equals a
            // Contains check on the list.
            foreach (var p in EmbeddedProvider())
            {
                if (p == ProviderName)
                {
                    val = true;
                    break;
                }
            }
            return val;
        }
        #endregion
        /// <summary>
        /// Parses the postings file with a comma as the only separator and the class encoding,
        /// returning one string array per row.
        /// </summary>
        private List<string[]> GetBuchungen(string path)
        {
            // Caches the parsed postings file on first use. Later calls return the same list even
            // if a different path is passed.
            if (listeBuchungen == null)
            {
                // The readers that use this list still strip quote characters from each field they
                // read.
                listeBuchungen = Faktoren.PrepareData(path, new[] { "," }, encoding);
            }
            return listeBuchungen;
        }
        /// <summary>
        /// Null until the first GetBuchungen call. From then on Verdichtungskonten and Buchungen
        /// read the same row arrays, so a change one made to a row would be seen by the other.
        /// </summary>
        private List<string[]> listeBuchungen;
        /// <summary>
        /// Holds one entry per fully parsed line of every salden.csv found by DatenEinlesen, sorted
        /// by account. Buchungen_Saldenliste and Saldenliste only group it; neither adds to it nor
        /// removes from it.
        /// </summary>
        private List<TempSaldenliste> SaldenlisteDiamant = new List<TempSaldenliste>();
        /// <summary>
        /// Old person account to old summary account, both as text taken from the postings file.
        /// Verdichtungskonten adds entries and Konten reads them to fill VERDICHTKONTO on debtors
        /// and creditors.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// New account number to short label. Konten fills it from the chart of accounts, keeping
        /// the first label per number; Saldenliste and OffenePosten read it by the converted number
        /// of each record.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Detects one client from a folder. Every return path adds exactly one Mandantenstamm to
        /// the list; failure is signalled through that record's Result and an empty Mandantennummer
        /// rather than through an empty list.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();
            var liste = new List<Mandantenstamm>();
            var mandant = new Mandantenstamm();
            // Only the exact text manuell starts the manual check. Any other value, null included,
            // marks detection as successful and leads straight to the file scans.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }
            // A failed manual check answered with OK by ErrorResult returns at once with an empty
            // client number. Any other answer skips both file scans and falls through to the saved
            // master file check at the end.
            if (!mandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    liste.Add(mandant);
                    return liste;
                }
            }
            else
            {
                var dCheck = new List<string>();
                // More than one chart-of-accounts file means several years in the folder.
                // Detection stops with an error record.
                dCheck = Directory.EnumerateFiles(PathZeitraum, "kontenstamm.csv".ToLower(), SearchOption.AllDirectories).ToList();
                // Example: two years exported side by side give two kontenstamm.csv files, Count
                // 2, and the record returns with Result false before index.xml is read.
                if (dCheck.Count > 1)
                {
                    // Error_AnzahlJahre_Result gets the file count and the short provider name;
                    // its result is converted to text and not kept.
                    mandant.Error_AnzahlJahre_Result(dCheck.Count, NameDerKlasse.Split('.').Last()).ToString();
                    dCheck.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    // The record leaves with Result false; no index.xml is read and no account
                    // lengths are derived in this case.
                    liste.Add(mandant);
                    return liste;
                }
                else
                {
                    try
                    {
                        // Each index.xml found is read in turn and overwrites the fields set from
                        // the one before, so with several files the last one enumerated wins.
                        // Chart files were counted above, but index.xml files are not limited.
                        foreach (var xml in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                        {
                            FileInfo fi = new FileInfo(xml);
                            string path = fi.Directory.Name;
                            var datensupplier = new List<string>();
                            XmlDocument xDoc = new XmlDocument();
                            // Load throws on malformed XML; the catch below shows the message and
                            // the method continues with the account-length detection.
                            xDoc.Load(fi.FullName); 
                            // GetElementsByTagName searches all descendants of the root element,
                            // so DataSupplier elements are found at any depth.
                            XmlNodeList supplier_Knoten = xDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int i = 0; i < supplier_Knoten.Count; i++)
                            {
                                // Slashes are removed so that closing tags look like opening tags.
                                // The inner XML can then be split on "<Name>", "<Location>" and
                                // "<Comment>" tags: part 1 is the name, part 3 the location and
                                // part 5 the comment.
                                datensupplier.Add(supplier_Knoten[i].InnerXml.Replace("/", ""));
                            }
                            // Every supplier overwrites the name, location, path and year set by
                            // the one before, so with several DataSupplier elements the last one's
                            // values remain.
                            for (int i = 0; i < datensupplier.Count; i++)
                            {
                                var splitter = new[] { "<Name>", "<Location>", "<Comment>" };
                                // Example: inner XML <Name>A &amp;
                                // B</Name><Location>Town</Location><Comment>...</Comment> becomes
                                // <Name>A &amp;
                                // B<Name><Location>Town<Location><Comment>...<Comment> and splits
                                // into empty, A &amp; B, empty, Town, empty, ..., empty. Slashes
                                // inside values are removed as well, so a location A/B arrives as
                                // AB.
                                string[] werte = datensupplier[i].Split(splitter,StringSplitOptions.None);

                                // The XML-escaped ampersand is written out as "und".
                                string name = werte[1].Replace("&amp;", "und");
                                // A supplier element with fewer than these three tag pairs leaves
                                // werte too short, and the index access throws into the
                                // message-box catch below.
                                string ort = werte[3];

                                // The supplier name serves as both the full name and the short
                                // name of the client.
                                mandant.Name1 = name;
                                mandant.Kurzbezeichnung = name;
                                mandant.Ort = ort;
                                // DirectoryName is the folder that holds this index.xml.
                                mandant.PathOriginalFibu = fi.DirectoryName;
                                // The provider name is the last dot-separated part of
                                // NameDerKlasse, which is the bare class name.
                                mandant.Provider = NameDerKlasse.Split('.').Last();

                                // Each single space is a separator, so two spaces in a row yield
                                // an empty word and push later words one position further. A
                                // comment of fewer than four words throws IndexOutOfRange, which
                                // the catch below reports.
                                string[] splits = werte[5].Split(' ');
                                // The fourth word of the comment holds the year, followed by a
                                // colon. A single year such as "2023" gives a calendar fiscal year
                                // from 01.01 to 31.12. A value containing "_" leaves the year
                                // empty.
                                mandant.Jahr = splits[3].Replace(":", string.Empty);
                                if (!mandant.Jahr.Contains("_"))
                                {
                                    mandant.WjBeginnTag = "01";
                                    mandant.WjBeginnMonat = "01";
                                    mandant.WjBeginnJahr = mandant.Jahr;
                                    // Dates are built as day.month.year text by concatenation,
                                    // with the year exactly as taken from the comment and not
                                    // checked as a number.
                                    mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                                    mandant.WjEndeTag = "31";
                                    mandant.WjEndeMonat = "12";
                                    mandant.WjEndeJahr = mandant.Jahr;
                                    mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                }
                                else
                                {
                                    // A year containing an underscore leaves the WjBeginn and
                                    // WjEnde fields as they were and clears only Jahr.
                                    mandant.Jahr = string.Empty;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Errors while reading index.xml only show a hint; execution continues
                        // with the account-length detection and the record is still returned.
                        MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
                // Any exception in this block, such as a line with too few fields or a non-numeric
                // number in Convert.ToInt64, is swallowed by the empty catch. The rest of the
                // length detection is then skipped and the record is returned with whatever was
                // set before.
                try
                {
                    var bank_Konto = new List<string>();
                    var bank_Fibu_Datei = new List<string>();
                    var bank_Konto_Laengen = new List<int>();
                    var personenkonto_D_Konto_Laengen = new List<int>();
                    var personenkonto_K_Konto_Laengen = new List<int>();
                    // The chart of accounts is scanned several times. Each scan takes the first
                    // general-ledger account whose label starts with a fixed text, and these
                    // accounts drive the chart-of-accounts detection in SkrParameter.
                    bank_Konto = Directory.EnumerateFiles(PathZeitraum, "kontenstamm.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (bank_Konto.Count > 0)
                    {
                        // Fixed column positions are used here instead of the index.xml column
                        // maps, which DatenfelderErmitteln builds only during DatenEinlesen.
                        // Despite their names, Konto_Nummer selects the label column and
                        // Konto_Name the number column.
                        int Konto_Nummer = 3;
                        int Konto_Name = 1;
                        string Bank_Konto = string.Empty;
                        string Forderung_Konto = string.Empty;
                        string Geldtransit_Konto = string.Empty;
                        string Kasse_Konto = string.Empty;
                        string Edv_Konto = string.Empty;
                        string SV_Sachkonto = string.Empty;
                        string Verbindlichkeiten_Konto = string.Empty;
                        // Only the first chart file is read; more than one would have returned
                        // earlier. The lines stay in memory for every scan below and for the
                        // person-account pass.
                        bank_Fibu_Datei = System.IO.File.ReadAllLines(bank_Konto[0], encoding).ToList();
                        // Example: a row with number field 0001200, class S and label Bank 1 gives
                        // Bank_Konto 1200; a later row labelled Bank 2 is never reached because
                        // the loop breaks.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            // Column 2 is the account class and column 3 the label. Column 1 holds
                            // the number, which is read as Int64 so that leading zeros drop out.
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();
                            
                            // The class must be exactly s after quote removal and lowercasing, and
                            // only the start of the label is compared; a header row whose class
                            // caption is not s is passed over.
                            if (s == "s" & k.StartsWith("bank"))
                            {
                                Bank_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                // The round trip through Int64 drops leading zeros, so 0001200
                                // becomes 1200.
                                Bank_Konto = Convert.ToString(Convert.ToInt64(Bank_Konto));
                                break;
                            }
                        }
                        // Same scan for the receivables account. StartsWith compares the literal
                        // text, so the dots in l.u.l. must appear exactly as written.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("forderungen aus l.u.l."))
                            {

                                Forderung_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                Forderung_Konto = Convert.ToString(Convert.ToInt64(Forderung_Konto));
                                break;
                            }
                        }
                        // Same scan for the cash-in-transit account, taking the first
                        // general-ledger label that starts with geldtransit.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("geldtransit"))
                            {
                                Geldtransit_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                Geldtransit_Konto = Convert.ToString(Convert.ToInt64(Geldtransit_Konto));
                                break;
                            }
                        }
                        // Same scan for the cash account; any general-ledger label beginning with
                        // kasse matches, and the first in file order wins.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("kasse"))
                            {

                                Kasse_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                Kasse_Konto = Convert.ToString(Convert.ToInt64(Kasse_Konto));
                                break;
                            }
                        }
                        // Same scan for the first general-ledger label beginning with edv.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("edv"))
                            {
                                Edv_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                Edv_Konto = Convert.ToString(Convert.ToInt64(Edv_Konto));
                                break;
                            }
                        }
                        // Same scan for the general-ledger carryforward account. The prefix
                        // contains ä, so it matches only when the file decodes that letter to the
                        // same character under the class encoding.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("saldenvorträge sachkonten"))
                            {

                                SV_Sachkonto = splits[Konto_Name].Replace("\"", string.Empty);
                                SV_Sachkonto = Convert.ToString(Convert.ToInt64(SV_Sachkonto));
                                break;
                            }
                        }
                        // Same scan for trade payables; the full prefix must match, so an
                        // abbreviated label leaves Verbindlichkeiten_Konto empty.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string s = splits[2].Replace("\"", string.Empty).ToLower();
                            string k = splits[Konto_Nummer].Replace("\"", string.Empty).ToLower();

                            if (s == "s" & k.StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {

                                Verbindlichkeiten_Konto = splits[Konto_Name].Replace("\"", string.Empty);
                                Verbindlichkeiten_Konto = Convert.ToString(Convert.ToInt64(Verbindlichkeiten_Konto));
                                break;
                            }
                        }
                        // SkrParameter receives the seven numbers found, with an empty string for
                        // each label that had no match. LaengeSachkonten is read back from mandant
                        // right after this call.
                        mandant.SkrParameter(mandant,Bank_Konto, Forderung_Konto, Geldtransit_Konto, Kasse_Konto, 
                                                        Edv_Konto, SV_Sachkonto, Verbindlichkeiten_Konto);
                        // A non-empty general-ledger length is marked as ermittelt, meaning it
                        // came from the file.
                        if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
                        {
                            mandant.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    // Lengths of all person-account numbers (class D versus the rest) are
                    // collected to determine the person-account length.
                    if (bank_Fibu_Datei.Count > 0)
                    {
                        // Second pass over the same lines. When no chart file exists
                        // bank_Fibu_Datei is empty, the guard above skips the pass and
                        // Personen_Laengen is not called.
                        for (int i = 0; i < bank_Fibu_Datei.Count; i++)
                        {
                            string line = bank_Fibu_Datei[i];
                            string[] splits = line.Split(',');
                            string k = splits[2].Replace("\"", string.Empty).ToLower();
                            // Every class other than s counts. Class d goes into the D list and
                            // every other class into the K list, while the combined list receives
                            // all of them.
                            if (k != "s")
                            {
                                string Konto_Lenge = splits[1].Replace("\"", string.Empty);
                                double Konto_Nummer_Double = 0;
                                // Parsing drops leading zeros before the length is taken: 0010001
                                // gives 10001 and a length of 5. A value that does not parse is
                                // measured as written.
                                if (double.TryParse(Konto_Lenge, out Konto_Nummer_Double))
                                {
                                    Konto_Lenge = Konto_Nummer_Double.ToString();
                                }
                                if (splits[2].Replace("\"", string.Empty).ToLower().Equals("d"))
                                {
                                    personenkonto_D_Konto_Laengen.Add(Konto_Lenge.Length);
                                }
                                else
                                {
                                    personenkonto_K_Konto_Laengen.Add(Konto_Lenge.Length);                        
                                }
                                bank_Konto_Laengen.Add(Konto_Lenge.Length);
                            }
                        }
                        // Personen_Laengen gets the D lengths, the non-D lengths and the combined
                        // list and writes its outcome onto mandant, where Result and
                        // LaengePersonenkonten are read next.
                        mandant.Personen_Laengen(mandant, personenkonto_D_Konto_Laengen, personenkonto_K_Konto_Laengen, bank_Konto_Laengen);
                        // Personen_Laengen can mark the detection as failed. The client is then
                        // returned with no client number.
                        if (!mandant.Result)
                        {
                            mandant.Mandantennummer = string.Empty;
                            liste.Add(mandant);
                            return liste;
                        }
                        // A non-empty person-account length is marked as ermittelt in the same way
                        // as the general-ledger length above.
                        if (!string.IsNullOrEmpty(mandant.LaengePersonenkonten))
                        {
                            mandant.Art_Laenge_Personenkonten = "ermittelt";
                        }
                    }
                    // The local lists are emptied before leaving the try; none of them is used
                    // after this point.
                    bank_Konto_Laengen.Clear();
                    bank_Konto.Clear();
                    bank_Fibu_Datei.Clear();
                }
                catch (Exception)
                {
                }
            }

            // Reached on every path that did not return early, including a failed manual check
            // whose answer was not OK.
            var mandant_dtb = new List<string>();
            // A saved client master file overrides or adds to the detected data, wherever it
            // appears under the folder.
            mandant_dtb = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (mandant_dtb.Count > 0)
            {
                // MandantenstammGespeichert receives every matching file path and updates the same
                // record that is returned.
                mandant.MandantenstammGespeichert(mandant, mandant_dtb);
            }
            liste.Add(mandant);
            return liste;
        }

        /// <summary>
        /// Which files are picked up depends on the Chk_ flags of faktoren; a file whose option is
        /// off is handled like a missing one, so its step below is skipped.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            var sKontenstamm = string.Empty;
            var sBuchungen = string.Empty;
            var sSaldenliste = string.Empty;
            var sOpListen = string.Empty;
            // Every CSV below the import folder is checked by name. When a name occurs in several
            // subfolders, the last one enumerated wins.
            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                // Names are compared lowercased, so Kontenstamm.CSV is found too, at any folder
                // depth.
                fi = new FileInfo(file);
                string Dateiname = fi.Name.ToLower();
                if (Dateiname.Equals("kontenstamm.csv"))
                {
                    // One chart file feeds all three master-data kinds, so it is taken when any of
                    // them is selected; Konten then builds general-ledger, debtor and creditor
                    // records together, whichever flag was set.
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        sKontenstamm = fi.FullName;
                    }
                }
                else if (Dateiname.Equals("buchungen_ohne_kore.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        sBuchungen = fi.FullName;
                    }
                }
                else if (Dateiname.Equals("salden.csv")) 
                {
                    // salden.csv is parsed during this scan rather than in a later step. When
                    // several files with this name exist, each is parsed and appended to
                    // SaldenlisteDiamant, while sSaldenliste keeps only the last path.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        sSaldenliste = fi.FullName;
                        var saldenlisteLines = new List<string>();
                        saldenlisteLines = File.ReadAllLines(sSaldenliste, encoding).ToList();
                        var tempSaldenliste = new TempSaldenliste();
                        // Each line is parsed on its own, first with quote handling. If that
                        // throws, for example on a stray quote inside a field, the line is parsed
                        // again treating quotes as plain characters.
                        for (int i = 0; i < saldenlisteLines.Count; i++)
                        {
                            // Each line gets its own StringReader and TextFieldParser, so one
                            // malformed line cannot affect how the next line is split.
                            var linie = saldenlisteLines[i];
                            string[] felder;
                            try
                            {
                                var text = new StringReader(linie);
                                var tfp = new TextFieldParser(text)
                                {
                                    Delimiters = new[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };

                                // ReadFields returns null when the line holds no data, for example
                                // an empty line. The index access below then throws and the
                                // per-line catch shows a message box.
                                felder = tfp.ReadFields();
                                if (tfp != null)
                                {
                                    tfp.Dispose();
                                }
                                text.Dispose();
                                text = null;
                            }
                            catch (Exception e)
                            {
                                // The fallback keeps quote characters as part of the field text;
                                // the Replace calls below strip them.
                                var text = new StringReader(linie);
                                var tfp = new TextFieldParser(text)
                                {
                                    Delimiters = new[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };

                                felder = tfp.ReadFields();
                                if (tfp != null)
                                {
                                    tfp.Dispose();
                                }
                                text.Dispose();
                                text = null;
                            }
                            try
                            {
                                if (faktoren.Chk_Saldenlisten)
                                {
                                    tempSaldenliste = new TempSaldenliste();
                                    double Doubletest = 0;
                                    // Rows whose account field is not numeric, such as a header
                                    // line, are skipped.
                                    if (!double.TryParse(felder[1].Replace("\"",""), out Doubletest))
                                    {
                                        continue;
                                    }
                                    // Fixed positions are used, not the Dict_Saldenliste map,
                                    // which DatenfelderErmitteln fills only after this scan: field
                                    // 1 account, 3 account type, 7 period, 8 currency, 9 debit and
                                    // 10 credit.
                                    tempSaldenliste.Konto = Convert.ToDouble(felder[1].Replace("\"", ""));
                                    tempSaldenliste.Periode = felder[7].Replace("\"", "");
                                    // The period field has the form "period.year". For example,
                                    // "03.2023" gives PeriodePeriode 3 and Jahr 2023. A missing
                                    // year part throws and is reported per line.
                                    string[] buchungsperioden = felder[7].Replace("\"", "").Split('.');
                                    int buchungsPeriodenNummer = 0;
                                    // A non-numeric period part leaves 0, and period 0 is later
                                    // treated as the opening balance.
                                    int.TryParse(buchungsperioden[0], out buchungsPeriodenNummer);
                                    tempSaldenliste.PeriodePeriode = buchungsPeriodenNummer;
                                    // Currency and account type are copied as text without any
                                    // check.
                                    tempSaldenliste.Whrung = felder[8].Replace("\"", "");
                                    tempSaldenliste.Kontotyp = felder[3].Replace("\"", "");
                                    // A year part that is not a whole number makes Convert.ToInt32
                                    // throw; the line is reported and left out.
                                    tempSaldenliste.Jahr = Convert.ToInt32(buchungsperioden[1]);
                                    // A minus sign anywhere in the field is removed and the value
                                    // negated. "-12,50" and "12,50-" both become -12.50. Parsing
                                    // follows the current culture.
                                    if (felder[9].Replace("\"", "").Contains("-"))
                                    {
                                        // Values are stored unrounded; Buchungen_Saldenliste and
                                        // Saldenliste round each one to two decimals before adding
                                        // it to a period bucket.
                                        tempSaldenliste.SollEw = Convert.ToDouble(felder[9].Replace("\"", "").Replace("-",string.Empty))*-1;
                                    }
                                    else
                                    {
                                        tempSaldenliste.SollEw = Convert.ToDouble(felder[9].Replace("\"", ""));
                                    }
                                    if (felder[10].Replace("\"", "").Contains("-"))
                                    {
                                        tempSaldenliste.HabenEw = Convert.ToDouble(felder[10].Replace("\"", "").Replace("-", string.Empty)) * -1;
                                    }
                                    else
                                    {
                                        tempSaldenliste.HabenEw = Convert.ToDouble(felder[10].Replace("\"", ""));
                                    }                     
                                    // Only lines that pass every parse reach the list; a failure
                                    // at any field leaves the half-filled record out.
                                    SaldenlisteDiamant.Add(tempSaldenliste);
                                }
                            }
                            catch (Exception e)
                            {
                                // Each failing line shows its own message box and reading
                                // continues with the next line, so a file with many bad lines
                                // produces many boxes.
                                MessageBox.Show(e.Message);
                            }
                        }
                        // Sorting by account as Int64 keeps the groups in Buchungen_Saldenliste
                        // and Saldenliste in account order.
                        SaldenlisteDiamant = SaldenlisteDiamant.OrderBy(k => Convert.ToInt64(k.Konto)).ToList();
                    }
                }
                else if (Dateiname.Equals("offene_posten.csv"))
                {
                    // Open items are only located here; OffenePosten parses the file at the end of
                    // DatenEinlesen.
                    if (faktoren.Chk_OpListen)
                    {
                        sOpListen = fi.FullName;
                    }
                }
            }

            // Field positions must be known before any file is mapped. Every reader below looks up
            // its columns in the dictionaries built here.
            DatenfelderErmitteln(thirdPartyProvidersImport,faktoren);
            // Verdichtungskonten runs only when the postings file was selected and found;
            // otherwise the skip list keeps whatever it held before this call.
            if (!string.IsNullOrEmpty(sBuchungen))
            {
                // Summary accounts must be collected before Konten, which assigns them to debtors
                // and creditors. They must also be collected before Buchungen, which skips them
                // through dictSkipkonten.
                Verdichtungskonten(sBuchungen, faktoren, kontenrahmen_Alt);
            }
            if (!string.IsNullOrEmpty(sKontenstamm))
            {
                // Konten fills Dict_Beschriftungen, which Saldenliste and OffenePosten use later
                // for labels. It must therefore run before both.
                Konten(sKontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Mode 0 builds postings from the single bookings. Mode 1 builds them from period
            // balances. Other values build no postings at all.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // In mode 0 single postings are read only when buchungen_ohne_kore.csv was
                // selected and found; without it no postings are built.
                if (!string.IsNullOrEmpty(sBuchungen))
                {
                    Buchungen(sBuchungen, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(sSaldenliste))
                {
                    // Buchungen_Saldenliste works from SaldenlisteDiamant, which the scan above
                    // fills only when Chk_Saldenlisten is set, the same condition that sets
                    // sSaldenliste.
                    Buchungen_Saldenliste(sSaldenliste, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
                }
            }
            // The balance list is always built when salden.csv was found, whatever the posting
            // mode.
            if (!string.IsNullOrEmpty(sSaldenliste))
            {
                Saldenliste(sSaldenliste, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);
            }
            else
            {
                // A missing balances file shows an error, and the open-item step still runs
                // afterwards.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            if (!string.IsNullOrEmpty(sOpListen))
            {
                // Runs last, so labels stored by Konten are available to it.
                OffenePosten(sOpListen, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);

            }
        }

        /// <summary>
        /// Builds the four column maps that Konten, Buchungen and OffenePosten use to find fields
        /// by name. The dictionaries are replaced at the start, so maps from an earlier run are
        /// gone even when index.xml cannot be read.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            var dIndex = "index.xml";
            var check_export = new List<string>();
            // The folder containing buchungen_ohne_kore.csv is taken as the export root. The
            // index.xml must sit next to that file.
            check_export = Directory.EnumerateFiles(faktoren.Path_Import, "buchungen_ohne_kore.csv".ToLower(), SearchOption.AllDirectories).ToList();
            // Without buchungen_ohne_kore.csv no index.xml is read and all four maps stay empty;
            // Konten and OffenePosten then skip every row, since each row needs a Kontonummer
            // column.
            if (check_export.Count > 0)
            {
                // DirectoryInfo is built from the file path, so Parent is the folder containing
                // the postings file. With several postings files only the first one enumerated
                // decides the folder.
                DirectoryInfo di = new DirectoryInfo(check_export.First());
                di = di.Parent;
                if (File.Exists(System.IO.Path.Combine(di.FullName, dIndex)))
                {
                    XmlDocument xDoc = new XmlDocument();
                    try
                    {
                        xDoc.Load(System.IO.Path.Combine(di.FullName, dIndex));
                        XmlNode knoten;
                        // Each Table node describes one CSV. Its VariableLength children list the
                        // columns in file order, and that order gives the index stored for each
                        // name.
                        foreach (XmlNode node in xDoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A table is matched when its URL text contains the file name, so a
                            // URL with a folder part still matches. A Table without a URL child
                            // throws and ends the whole loop through the outer catch.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenstamm.csv"))
                            {
                                // When a table has no VariableLength child, knoten is null and the
                                // foreach throws; the catch then moves on to the next Table.
                                knoten = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // index counts only named, first-seen columns and so gives
                                    // each name its zero-based position in a row. Example:
                                    // children named Kontonummer, Bezeichnung and Klasse map to 0,
                                    // 1 and 2.
                                    var index = 0;
                                    foreach (XmlNode kindknoten in knoten.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try
                                        {
                                            // Children without a Name element, such as a
                                            // primary-key declaration, are skipped and do not
                                            // advance the column index.
                                            datenfeld.Feld = kindknoten.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e)
                                        {
                                            continue;
                                        }
                                        // Duplicate column names keep their first position. A
                                        // later duplicate does not advance the index, so all
                                        // columns after it are one position early.
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, index);
                                            index++;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    continue;
                                }
                            }
                            // Same column mapping for salden.csv, stored in Dict_Saldenliste.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("salden.csv"))
                            {
                                knoten = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode kindknoten in knoten.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = kindknoten.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, index);
                                            index++;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    continue;
                                }
                            }
                            // Same column mapping for the postings file, stored in Dict_Buchungen.
                            // Buchungen reads its fields through this map, while
                            // Verdichtungskonten uses fixed positions.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungen_ohne_kore.csv"))
                            {
                                knoten = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode kindknoten in knoten.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = kindknoten.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, index);
                                            index++;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    continue;
                                }
                            }
                            // Same column mapping for offene_posten.csv, stored in
                            // Dict_Offeneposten for OffenePosten.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("offene_posten.csv"))
                            {
                                knoten = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode kindknoten in knoten.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = kindknoten.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception e)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(datenfeld.Feld, index);
                                            index++;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A broken index.xml leaves the dictionaries partly filled. The readers
                        // then skip rows, because the column lookups fail.
                        MessageBox.Show(e.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // With the postings file present but no index.xml beside it, the maps stay
                    // empty and only this error is shown; DatenEinlesen goes on with the other
                    // steps.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                check_export.Clear();
            }
        }
        /// <summary>
        /// Collects person-account to summary-account pairs from the postings file and puts each
        /// summary account on the skip list, so it has to run before Konten and Buchungen.
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren,Kontenrahmen kontenrahmen_Alt)
        {
            // Reuses the parse cached by GetBuchungen, so Buchungen later works on the same row
            // arrays without reading the file again.
            var daten_Buchungen = GetBuchungen(path);
            // The skip list is rebuilt from scratch for each export. Entries from an earlier run
            // would otherwise suppress postings here.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            try
            {
                // Rows are grouped by the text of field 1, and each group yields at most one pair.
                var GroupByVerdichtung = daten_Buchungen.GroupBy(s => s[1]);
                foreach (var gruppe in GroupByVerdichtung)
                {
                    // The start value 0 fails the greater-than-zero test below, and because &&
                    // short-circuits, the still empty summary account is never converted for such
                    // a group.
                    var Stammdaten_altesKonto = "0";
                    var Stammdaten_verdichtung = string.Empty;
                    foreach (var felder in gruppe)
                    {
                        // Only rows whose counter-account field is longer than the general-ledger
                        // length count as person accounts. The last such row in the group wins.
                        // Field 21 holds that person account and field 19 holds the summary
                        // account.
                        if (Convert.ToInt64(felder[21].Replace("\"", "").Replace(">", string.Empty).Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                        {
                            // Example: with Alt_Skr_Laenge_Sachkonten 4, a counter-account field
                            // >10001 is stripped to 10001, length 5, and counts; 1200, length 4,
                            // does not.
                            Stammdaten_altesKonto = felder[21].Replace("\"", "").Replace(">", string.Empty).ToString();
                            Stammdaten_verdichtung = felder[19].Replace("\"", "").Replace(">", string.Empty).ToString();
                        }
                    }
                    // A non-numeric person or summary account throws inside this try, and only
                    // that group is dropped, with no message.
                    try
                    {
                        // Summary accounts up to 1399 are ignored. A person account is mapped only
                        // when its summary account is greater than 1399.
                        if ((Convert.ToInt64(Stammdaten_altesKonto) > 0) && (Convert.ToInt64(Stammdaten_verdichtung) > 1399))
                        {
                            if (!Dict_Verdichtung.ContainsKey(Stammdaten_altesKonto))
                            {
                                // The first summary account seen for a person account is kept, and
                                // later groups cannot overwrite it.
                                Dict_Verdichtung.Add(Stammdaten_altesKonto, Stammdaten_verdichtung);
                            }
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Stammdaten_verdichtung))
                            {
                                // Summary accounts go into the skip list. Buchungen then drops
                                // postings on them so their amounts are not booked twice, once on
                                // the summary and once on the person account.
                                kontenrahmen_Alt.dictSkipkonten.Add(Stammdaten_verdichtung, 0);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                    }
                }
            }
            catch (Exception e)
            {
                // An error outside the per-group try, such as a row with fewer than 22 fields,
                // ends the whole scan with a message; pairs and skip entries collected so far
                // remain.
                MessageBox.Show(e.Message);
            }
        }
        /// <summary>
        /// Builds general-ledger, sub-account, debtor and creditor master records from the chart
        /// file through the Dict_Kontenplan column map, and records each new account's label for
        /// later readers.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var daten_Stammdaten = new List<string[]>();
            // The chart file is parsed again here through PrepareData; nothing from the line scans
            // in client detection is reused.
            daten_Stammdaten = Faktoren.PrepareData(path, new[] { "," }, encoding);
            var zaehler = 0;
            foreach (var felder_Konten in daten_Stammdaten)
            {
                // zaehler is the 1-based row number passed to ErrorResult; it counts every row,
                // including those skipped with continue.
                zaehler++;
                var stammSachkonto = new Sachkonto();
                var stammUnterkonto = new Unterkonto();
                var stammkonto_Personenkonto = new Personenkonto();

                try
                {
                    // Master records are dated at the start of the fiscal year and carry the new
                    // client number.
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammkonto_Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammkonto_Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int spalte;
                    string[] doppelpunkt;
                    // Rows without a Kontonummer column are skipped entirely. The account number
                    // is the key for everything after it.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out spalte))
                    {
                        stammSachkonto.AltKonto = felder_Konten[spalte].Replace("\"", "");
                        double DoubleTest = 0;
                        // Parsing through double drops leading zeros and quotes. For example,
                        // "00012000" becomes "12000".
                        if (double.TryParse(stammSachkonto.AltKonto, out DoubleTest))
                        {
                            stammSachkonto.AltKonto = DoubleTest.ToString();
                        }
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);
                        double Double = 0;
                        // A converted number that is not numeric counts as unmapped. Without a
                        // change of chart of accounts it is listed for the user; with a change it
                        // is dropped silently.
                        if (!double.TryParse(stammSachkonto.KONTO, out Double))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                // Rejected accounts go to a static list reached through the
                                // ThirdPartyProvidersImport type, not through the instance passed
                                // in.
                                stammSachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                                continue;
                            }
                            continue;
                        }
                    }
                    else
                    {
                        // When index.xml was missing, the column map is empty and every row leaves
                        // here.
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out spalte))
                    {
                        // Short and long label both take the same column.
                        stammSachkonto.KURZBEZ = felder_Konten[spalte].Replace("\"", "");
                        stammSachkonto.BEZEICHNUNG = felder_Konten[spalte].Replace("\"", "");
                    }
                    // The part after the dot is a sub-account. It becomes its own sub-account
                    // record, and the main account loses its labels.
                    doppelpunkt = stammSachkonto.KONTO.Split('.');
                    if (doppelpunkt.Length > 1)
                    {
                        stammSachkonto.KONTO = doppelpunkt[0];
                        // Example: a converted 1200.5 leaves KONTO 1200 and hands 5, the label and
                        // 1200 to UnterkontoSachkontoErmitteln. Convert.ToInt64 on the client
                        // number throws for a non-numeric value, sending the row to the catch.
                        stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, doppelpunkt[1], stammSachkonto.BEZEICHNUNG, doppelpunkt[0]);
                        stammSachkonto.KURZBEZ = "";
                        stammSachkonto.BEZEICHNUNG = "";
                    }
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Klasse", out spalte))
                    {
                        stammSachkonto.TypKonto = felder_Konten[spalte].Replace("\"", "");
                    }
                    // Classes are compared lowercased, so s and S both match. A class other than
                    // s, d or k falls through every branch and the row adds nothing.
                    if (stammSachkonto.TypKonto.ToLower() == "s")
                    {
                        stammSachkonto.TypKonto = "S";
                        stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                        // The receivables and payables collective accounts get account type 0 and
                        // record type KA, unlike other general-ledger accounts.
                        if (stammSachkonto.AltKonto == Convert.ToString(kontenrahmen_Alt.FordLL2) || stammSachkonto.AltKonto == Convert.ToString(kontenrahmen_Alt.VerbLL2))
                        {
                            // These two values are assigned after Sachkonto_Nummern_Erweitern, so
                            // they take precedence over anything that call set in the same fields.
                            stammSachkonto.KONTENART = "0";
                            stammSachkonto.SATZART = "KA";
                        }
                        // Every class-s row is stored, including main accounts whose sub-account
                        // part was split off above.
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);
                        // The sub-account record is created for every row but added only when its
                        // SATZARTUKTO is UK; this method does not set that field itself.
                        if (stammUnterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                        }
                        // The first label wins per new number. A row with a sub-account stores an
                        // empty label here, because the main account's labels were cleared above.
                        if (!Dict_Beschriftungen.ContainsKey(stammSachkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(stammSachkonto.KONTO, stammSachkonto.KURZBEZ);
                        }
                    }
                    else if (stammSachkonto.TypKonto.ToLower() == "d")
                    {
                        // The debtor takes the old number read for the general-ledger record and
                        // normalises it through double again.
                        stammkonto_Personenkonto.AltKonto = stammSachkonto.AltKonto;
                        double DoubleTest = 0;
                        if (double.TryParse(stammkonto_Personenkonto.AltKonto, out DoubleTest))
                        {
                            stammkonto_Personenkonto.AltKonto = DoubleTest.ToString();
                        }
                        // Person accounts use Konverter_Konto_Personenkonten rather than the
                        // general-ledger converter used above.
                        stammkonto_Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammkonto_Personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // The multiplier widens person-account numbers to the new length. For
                        // example, 10001 times 10 gives 100010.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            stammkonto_Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammkonto_Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // Accounts outside the new debtor range are reported. OK skips the
                        // account, and any other answer ends reading the chart of accounts.
                        if (Convert.ToInt64(stammkonto_Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammkonto_Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (stammkonto_Personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkonto_Personenkonto);
                                continue;
                            }
                            // This return also skips the sorting at the end of Konten, so the
                            // lists are left unsorted.
                            return;
                        }
                        // Labels come from the general-ledger record. If the general-ledger
                        // converter produced a number with a dot, they were already cleared above,
                        // and the debtor gets empty labels.
                        stammkonto_Personenkonto.KURZBEZ = stammSachkonto.KURZBEZ;
                        stammkonto_Personenkonto.BEZEICHNUNG = stammSachkonto.BEZEICHNUNG;
                        stammkonto_Personenkonto.TypKonto = "D";
                        // Optional columns are copied only when index.xml declares them; otherwise
                        // the fields keep their defaults.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UstIdentNr", out spalte))
                        {
                            stammkonto_Personenkonto.USTID = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Steuernummer", out spalte))
                        {
                            stammkonto_Personenkonto.STEUERNUMMER = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankkontonr", out spalte))
                        {
                            stammkonto_Personenkonto.BANKKONTO1 = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankleitzahl", out spalte))
                        {
                            stammkonto_Personenkonto.BLZ1 = felder_Konten[spalte].Replace("\"", "");
                        }
                        string VerdichtungskontoDictVerdichtung = string.Empty;
                        // The summary account comes from Verdichtungskonten. It stays empty when
                        // there were no postings or the posting file was not selected.
                        if (Dict_Verdichtung.ContainsKey(stammkonto_Personenkonto.AltKonto))
                        {
                            VerdichtungskontoDictVerdichtung = Dict_Verdichtung[stammkonto_Personenkonto.AltKonto];
                        }
                        stammkonto_Personenkonto.VERDICHTKONTO = VerdichtungskontoDictVerdichtung;
                        if (!string.IsNullOrEmpty(stammkonto_Personenkonto.VERDICHTKONTO))
                        {
                            // The summary account is an old general-ledger number, so it goes
                            // through the general-ledger converter before
                            // VerdichtungskontoErweitern. A non-numeric result throws in
                            // Convert.ToInt64 and the row goes to the catch.
                            stammkonto_Personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammkonto_Personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            stammkonto_Personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(stammkonto_Personenkonto.VERDICHTKONTO), faktoren);
                        }
                        // Every debtor that passed the range check is stored, with or without a
                        // summary account.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammkonto_Personenkonto);
                        // The label is stored under the new debtor number, the form in which
                        // Saldenliste and OffenePosten look it up.
                        if (!Dict_Beschriftungen.ContainsKey(stammkonto_Personenkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(stammkonto_Personenkonto.KONTO, stammkonto_Personenkonto.KURZBEZ);
                        }
                    }
                    else if (stammSachkonto.TypKonto.ToLower() == "k")
                    {
                        // Mirrors the debtor branch with the creditor range, class K and
                        // ListeStammKreditoren.
                        stammkonto_Personenkonto.AltKonto = stammSachkonto.AltKonto;
                        double DoubleTest = 0;
                        if (double.TryParse(stammkonto_Personenkonto.AltKonto, out DoubleTest))
                        {
                            stammkonto_Personenkonto.AltKonto = DoubleTest.ToString();
                        }
                        stammkonto_Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammkonto_Personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            stammkonto_Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammkonto_Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // Example: with a creditor range of 70000 to 99999 and multiplier 10, a
                        // converted 70001 becomes 700010, lies outside and triggers the prompt.
                        if (Convert.ToInt64(stammkonto_Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stammkonto_Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (stammkonto_Personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkonto_Personenkonto);
                                continue;
                            }
                            // As in the debtor branch, this return leaves the lists unsorted.
                            return;
                        }
                        stammkonto_Personenkonto.KURZBEZ = stammSachkonto.KURZBEZ;
                        stammkonto_Personenkonto.BEZEICHNUNG = stammSachkonto.BEZEICHNUNG;
                        stammkonto_Personenkonto.TypKonto = "K";
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UstIdentNr", out spalte))
                        {
                            stammkonto_Personenkonto.USTID = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Steuernummer", out spalte))
                        {
                            stammkonto_Personenkonto.STEUERNUMMER = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankkontonr", out spalte))
                        {
                            stammkonto_Personenkonto.BANKKONTO1 = felder_Konten[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bankleitzahl", out spalte))
                        {
                            stammkonto_Personenkonto.BLZ1 = felder_Konten[spalte].Replace("\"", "");
                        }
                        string VerdichtungskontoDictVerdichtung = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(stammkonto_Personenkonto.AltKonto))
                        {
                            VerdichtungskontoDictVerdichtung = Dict_Verdichtung[stammkonto_Personenkonto.AltKonto];
                        }
                        stammkonto_Personenkonto.VERDICHTKONTO = VerdichtungskontoDictVerdichtung;
                        if (!string.IsNullOrEmpty(stammkonto_Personenkonto.VERDICHTKONTO))
                        {
                            stammkonto_Personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammkonto_Personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            stammkonto_Personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(stammkonto_Personenkonto.VERDICHTKONTO), faktoren);
                        }
                        // Creditors are stored the same way as debtors, whether or not a summary
                        // account was found.
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammkonto_Personenkonto);
                        if (!Dict_Beschriftungen.ContainsKey(stammkonto_Personenkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(stammkonto_Personenkonto.KONTO, stammkonto_Personenkonto.KURZBEZ);
                        }
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult shows the failing row number. OK continues with the next row,
                    // and any other answer stops reading the chart of accounts.
                    if (stammSachkonto.ErrorResult(e, zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    // Stopping here also skips the sorting below, so the lists keep the order of
                    // the file.
                    return;
                }
            }
            // The parsed rows are released once all records are built.
            daten_Stammdaten.Clear();
            try
            {
                // The sorts convert KONTO to Int64. A non-numeric number only shows a warning, and
                // the lists keep whatever order the sorts before the failure left.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception e)
            {
                // Only a warning follows; the import continues with the lists in the order they
                // have.
                MessageBox.Show(e.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Turns each row of the cached postings parse into one Buchung, leaving out summary
        /// accounts, rejected accounts and zero amounts, and hands the result over in one call at
        /// the end.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listeTempBuchungen = new List<Buchung>();
            var daten_Stammdaten = GetBuchungen(path);
            var zaehler = 0;
            foreach (var felder_Buchungen in daten_Stammdaten)
            {
                zaehler++;
                var buchungenTemp = new Buchung();
                var unterkontoTemp = new Unterkonto();
                var gegenUnterkontoTemp = string.Empty;
                var sortBelegnummer = string.Empty;
                try
                {
                    buchungenTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int spalte;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DVBelegnummer", out spalte))
                    {
                        //Belegnummer nicht verwendet
                        var bnr_Dummy = felder_Buchungen[spalte].Replace("\"", "").Replace(";", "-");
                    }
                    // The journal number is used as the sort key, so postings keep the export's
                    // booking order.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Journalnummer", out spalte))
                    {
                        sortBelegnummer = felder_Buchungen[spalte].Replace("\"", "").Replace(";", "-");
                    }
                    // Concatenating with an empty string gives an empty sort key when the
                    // Journalnummer column is absent.
                    buchungenTemp.SortNumber = "" +sortBelegnummer;
                    // Without a Kontonummer column every row is skipped and an empty list is
                    // handed over.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out spalte))
                    {
                        buchungenTemp.AltKonto = felder_Buchungen[spalte].Replace("\"", "");
                        double DoubleTest = 0;
                        if (double.TryParse(buchungenTemp.AltKonto, out DoubleTest))
                        {
                            // Example: 0001200 becomes 1200.
                            buchungenTemp.AltKonto = DoubleTest.ToString();
                        }
                        bool Sk = false;
                        // Numeric accounts are checked against the skip list as whole numbers, in
                        // the same form Verdichtungskonten stored them. This drops postings on
                        // summary accounts.
                        if (double.TryParse(buchungenTemp.AltKonto, out DoubleTest))
                        {
                            Sk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungenTemp.AltKonto).ToString());
                        }
                        else
                        {
                            Sk = kontenrahmen_Alt.SkipKonto_Check(buchungenTemp.AltKonto);
                        }
                        if (Sk)
                        {
                            continue;
                        }
                        // Ermitteln_Konto receives unterkontoTemp, the same object passed later to
                        // Ermitteln_Gegenkonto, and its Abgelehnt flag is read right after.
                        buchungenTemp.KONTO = (buchungenTemp.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkontoTemp)).ToString();
                        if (buchungenTemp.Abgelehnt)
                        {
                            // Rejected postings go to a static list reached through the type, not
                            // through the instance passed in, and are not handed over.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungenTemp);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Infogegenkonto", out spalte))
                    {
                        // The counter-account field may carry a ">" marker, which is removed
                        // before the number is mapped.
                        buchungenTemp.AltGegenkonto = felder_Buchungen[spalte].Replace("\"", "").Replace(">", string.Empty);
                        double DoubleTest = 0;
                        if (double.TryParse(buchungenTemp.AltGegenkonto, out DoubleTest))
                        {
                            buchungenTemp.AltGegenkonto = DoubleTest.ToString();
                        }
                        // Without an Infogegenkonto column GEGENKONTO stays unset and the posting
                        // is still kept.
                        buchungenTemp.GEGENKONTO = (buchungenTemp.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkontoTemp)).ToString();
                        // A rejected counter account is reported in the account fields, so the
                        // list shows the counter account that failed.
                        if (buchungenTemp.Abgelehnt)
                        {
                            buchungenTemp.AltKonto = buchungenTemp.AltGegenkonto;
                            buchungenTemp.KONTO = buchungenTemp.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungenTemp);
                            continue;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out spalte))
                    {
                        buchungenTemp.BELEGDATUM = felder_Buchungen[spalte].Replace("\"", "");
                        // Convert.ToDateTime throws on an unreadable document date. The catch then
                        // asks whether to skip the row.
                        buchungenTemp.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungenTemp.BELEGDATUM), faktoren);
                        // The document date doubles as booking date. WjMonat comes from
                        // ErmittelnWirtschaftJahresMonat with the fiscal-year start and this date,
                        // while calendar month and year are parsed again from the same text.
                        buchungenTemp.BUCHUNGSDATUMTAG = buchungenTemp.BELEGDATUM;
                        buchungenTemp.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchungenTemp.BUCHUNGSDATUMTAG);
                        buchungenTemp.KaldenderJahrMonat = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungenTemp.KaldenderJahrJahr = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out spalte))
                    {
                        // BELEGNR2 takes Belegnummer and BELEGNR takes InterneBelegnummer; in
                        // both, semicolons become hyphens.
                        buchungenTemp.BELEGNR2 = felder_Buchungen[spalte].Replace("\"", "").Replace(";", "-");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("InterneBelegnummer", out spalte))
                    {
                        buchungenTemp.BELEGNR = felder_Buchungen[spalte].Replace("\"", "").Replace(";", "-");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out spalte))
                    {
                        // Semicolons and commas are removed from the text, since they act as field
                        // separators in later output.
                        buchungenTemp.BUCHUNGSTEXT = felder_Buchungen[spalte].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out spalte))
                    {
                        if (!string.IsNullOrEmpty(felder_Buchungen[spalte].Replace("\"", "")))
                        {
                            // Example: Soll 1.250,00- under a German culture loses its minus,
                            // parses as 1250 and is negated to -1250.00. An empty field leaves
                            // BetragSoll unchanged.
                            if (felder_Buchungen[spalte].Replace("\"", "").Contains("-"))
                            {
                                buchungenTemp.BetragSoll = Convert.ToDouble(felder_Buchungen[spalte].Replace("\"", "").Replace("-", string.Empty))*-1;
                            }
                            else
                            {
                                buchungenTemp.BetragSoll = Convert.ToDouble(felder_Buchungen[spalte].Replace("\"", ""));
                            }
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out spalte))
                    {
                        if (!string.IsNullOrEmpty(felder_Buchungen[spalte].Replace("\"", "")))
                        {
                            if (felder_Buchungen[spalte].Replace("\"", "").Contains("-"))
                            {
                                buchungenTemp.BetragHaben = Convert.ToDouble(felder_Buchungen[spalte].Replace("\"", "").Replace("-", string.Empty))*-1;
                            }
                            else
                            {
                                buchungenTemp.BetragHaben = Convert.ToDouble(felder_Buchungen[spalte].Replace("\"", ""));
                            }
                        }
                    }
                    // The net amount is debit minus credit, rounded to cents. For example, Soll
                    // 100.00 and Haben 0 give 100.00. A net of zero is not imported.
                    buchungenTemp.BETRAG = Math.Round(buchungenTemp.BetragSoll - buchungenTemp.BetragHaben, 2);
                    // Example: Soll 50.00 and Haben 50.00 net to 0, so the row is skipped without
                    // a message.
                    if (buchungenTemp.BETRAG == 0)
                    {
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out spalte))
                    {
                        buchungenTemp.KOST1 = felder_Buchungen[spalte].Replace("\"", "");
                        buchungenTemp.GKOST1 = felder_Buchungen[spalte].Replace("\"", "");
                        // Cost centres are replaced through the mapping table when an entry
                        // exists. Otherwise the original value is kept on both sides.
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchungenTemp.KOST1))
                        {
                            buchungenTemp.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchungenTemp.KOST1];
                            buchungenTemp.GKOST1 = buchungenTemp.KOST1;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostentraeger", out spalte))
                    {
                        buchungenTemp.KOST2 = felder_Buchungen[spalte].Replace("\"", "");
                        buchungenTemp.GKOST2 = felder_Buchungen[spalte].Replace("\"", "");
                        // Cost objects follow the same rule through Dict_Kost2.
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchungenTemp.KOST2))
                        {
                            buchungenTemp.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchungenTemp.KOST2];
                            buchungenTemp.GKOST2 = buchungenTemp.KOST2;
                        }
                    }
                    // Currency is fixed to EUR and the key to 4 for every single posting,
                    // regardless of any currency column.
                    buchungenTemp.WAEHRUNGSID = "EUR";
                    buchungenTemp.BUCHUNGSSL = "4";
                    listeTempBuchungen.Add(buchungenTemp);
                }
                catch (Exception e)
                {
                    // ErrorResult gets the 1-based number of the failing row.
                    if (buchungenTemp.ErrorResult(e, zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            // Postings are handed over together only after all rows are read. A stop by the user
            // means nothing is handed over.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(listeTempBuchungen, faktoren);
        }

        /// <summary>
        /// Postings are appended straight to ListeBuchung group by group, so when the catch stops
        /// the method, what earlier groups added stays in the list.
        /// </summary>
        private void Buchungen_Saldenliste(string pathSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Groups the balance rows collected in DatenEinlesen by old account number. Each group
            // becomes one set of opening and monthly postings. The list is filled only while
            // reading salden.csv, so this method relies on DatenEinlesen having parsed that file
            // first.
            var saldenIDs = SaldenlisteDiamant.GroupBy(k => k.Konto);
            foreach (var saldenID in saldenIDs)
            {
                // temp_Saldo holds one account group's period totals and is created afresh per
                // group, so totals never carry from one account to the next.
                var temp_Saldo = new Saldo();
                var tempUnterkonto = new Unterkonto();
                var tempBuchungen = new Buchung();
                // buchungskreis stays 0 for every posting built here.
                int buchungskreis = 0;
                string ral_AktKonto = string.Empty;
                string ral_AktNeuKonto = string.Empty;
                string ral_AktUnterkonto = string.Empty;
                var salden = new List<TempSaldenliste>();
                // zaehler is declared outside the try so the catch can report the row reached
                // within the group.
                int zaehler = 0;
                foreach (var saldo in saldenID)
                {
                    salden.Add(saldo);
                }
                try
                {
                    zaehler = 0;
                    for (; zaehler < salden.Count; zaehler++)
                    {
                        // Only the first row of a group resolves the account. That resolution sets
                        // ral_AktKonto, ral_AktNeuKonto and ral_AktUnterkonto, which every posting
                        // below reuses.
                        if (zaehler == 0)
                        {
                            tempBuchungen.AltKonto = salden[zaehler].Konto.ToString();
                            double DoubleTest = 0;
                            if (double.TryParse(tempBuchungen.AltKonto, out DoubleTest))
                            {
                                tempBuchungen.AltKonto = DoubleTest.ToString();
                            }
                            bool Sk = false;
                            if (double.TryParse(tempBuchungen.AltKonto, out DoubleTest))
                            {
                                Sk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(tempBuchungen.AltKonto).ToString());
                            }
                            else
                            {
                                Sk = kontenrahmen_Alt.SkipKonto_Check(tempBuchungen.AltKonto);
                            }
                            // A continue here skips only this first row's bucket totals. The later
                            // rows of the group are still added up, but with ral_AktNeuKonto left
                            // empty no postings are produced.
                            if (Sk)
                            {
                                continue;
                            }
                            // UKONTO_KONTO is read after this call and copied to every posting of
                            // the group.
                            tempBuchungen.KONTO = (tempBuchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, tempUnterkonto)).ToString();
                            if (tempBuchungen.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(tempBuchungen);
                                // A rejected account is listed once, with the first row's data,
                                // and produces no postings because ral_AktNeuKonto stays empty.
                                continue;
                            }
                            else
                            {
                                // Accounts that resolve to one of the three balance-carryforward
                                // accounts get no postings. The opening and monthly postings below
                                // use those accounts as the offsetting side.
                                if (tempBuchungen.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString())
                                {
                                    // The comparisons are on text, so the converted number must
                                    // equal the carryforward number exactly as ToString prints it.
                                    continue;
                                }
                                if (tempBuchungen.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString())
                                {
                                    continue;
                                }
                                if (tempBuchungen.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
                                // These three values are the only state carried from the first row
                                // to the posting stage.
                                ral_AktKonto = tempBuchungen.AltKonto;
                                ral_AktNeuKonto = tempBuchungen.KONTO;
                                ral_AktUnterkonto = tempBuchungen.UKONTO_KONTO;
                            }
                        }
                        // Period 0 holds the opening balance. Periods 1 to 12 go to their own
                        // month buckets.
                        if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 0)
                        {
                            // Each value is rounded to cents before it is added, so the bucket is
                            // a sum of rounded amounts.
                            temp_Saldo.EbSoll += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.EbHaben += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 1)
                        {
                            temp_Saldo.Soll01 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben01 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 2)
                        {
                            temp_Saldo.Soll02 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben02 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 3)
                        {
                            temp_Saldo.Soll03 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben03 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 4)
                        {
                            temp_Saldo.Soll04 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben04 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 5)
                        {
                            temp_Saldo.Soll05 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben05 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 6)
                        {
                            temp_Saldo.Soll06 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben06 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 7)
                        {
                            temp_Saldo.Soll07 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben07 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 8)
                        {
                            temp_Saldo.Soll08 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben08 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 9)
                        {
                            temp_Saldo.Soll09 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben09 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 10)
                        {
                            temp_Saldo.Soll10 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben10 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 11)
                        {
                            temp_Saldo.Soll11 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben11 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 12)
                        {
                            temp_Saldo.Soll12 += Math.Round(salden[zaehler].SollEw,2);
                            temp_Saldo.Haben12 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 13)
                        {
                            // Periods 13 and 14 are added to the month 12 buckets; any other
                            // period number, such as 15 or a negative one, is ignored.
                            temp_Saldo.Soll12 += Math.Round(salden[zaehler].SollEw, 2);
                            temp_Saldo.Haben12 += Math.Round(salden[zaehler].HabenEw, 2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 14)
                        {
                            temp_Saldo.Soll12 += Math.Round(salden[zaehler].SollEw, 2);
                            temp_Saldo.Haben12 += Math.Round(salden[zaehler].HabenEw, 2);
                        }
                    }
                    // Opening balance is debit minus credit, rounded to cents. For example, EbSoll
                    // 1500.00 and EbHaben 250.50 give EbSaldo 1249.50.
                    temp_Saldo.EbSaldo = Math.Round(temp_Saldo.EbSoll - temp_Saldo.EbHaben, 2);
                    // An empty ral_AktNeuKonto means the first row was skipped or rejected, so the
                    // whole group produces no postings.
                    if (!string.IsNullOrEmpty(ral_AktNeuKonto))
                    {
                        // Each non-zero bucket becomes one posting and a zero bucket none, so an
                        // account yields at most 25: one opening posting plus a debit and a credit
                        // posting for each of 12 months.
                        if (temp_Saldo.EbSaldo != 0)
                        {
                            // A new Buchung per posting is needed because the list stores
                            // references; reusing one object would make every entry show the last
                            // values.
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            // Key 7 marks opening-balance postings. The monthly postings below use
                            // key 4.
                            tempBuchungen.BUCHUNGSSL = "7";
                            // AltKonto, KONTO and UKONTO_KONTO come from the first row of the
                            // group and are the same on every posting.
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            // Picks the carryforward offset account by multiplying the old number
                            // by the factor for its range. For example, old 1200 times factor 1 is
                            // at most Neu_Skr_Bis_Sachkonten, so it goes to the general-ledger
                            // carryforward account. Anything above the debtor range falls through
                            // to creditors.
                            if (Convert.ToInt64(tempBuchungen.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                // The general-ledger carryforward account is chosen when the
                                // scaled old number is at most the general-ledger limit.
                                tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(tempBuchungen.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren) && (Convert.ToInt64(tempBuchungen.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren))
                            {
                                // Example: with general-ledger limit 9999, multiplier 10 and a
                                // debtor range of 100000 to 699999, an old 10001 is above 9999,
                                // scales to 100010, lies inside, and the debtor carryforward
                                // account is used.
                                tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }
                            // EbSaldo keeps its sign, so a credit opening balance posts as a
                            // negative amount.
                            tempBuchungen.BETRAG = temp_Saldo.EbSaldo;
                            // The opening posting is placed in fiscal month 1, the same month as
                            // the first monthly postings.
                            tempBuchungen.WjMonat = 1;
                            // The posting date is derived from the fiscal-year month.
                            // BuchungsMonat maps month 1 to the first month of the fiscal year,
                            // not necessarily to January.
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            // BuchungsMonat gives a date, ToShortDateString formats it in the
                            // current culture, and DateTime.Parse reads it back in the same
                            // culture to get calendar month and year.
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            // Document number has the form "<account>_<month>", for example
                            // "1200_1". Debit and credit postings of the same month share this
                            // number.
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            // Opening and monthly postings differ in this text and in key 7 versus
                            // 4.
                            tempBuchungen.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll01 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            // Monthly postings offset against the clearing account, and the debit
                            // total is posted as it stands.
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll01;
                            tempBuchungen.WjMonat = 1;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben01 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            // Credit totals are posted as negative amounts against the same
                            // clearing account. A Haben01 of 300.00 becomes BETRAG -300.00, so
                            // debit and credit stay separate postings instead of being netted.
                            tempBuchungen.BETRAG = temp_Saldo.Haben01*-1;
                            tempBuchungen.WjMonat = 1;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        // Month 2 repeats the month 1 pattern: debit total as is, credit total
                        // negated, both with Neu_Skr_VerrechnungsKonto as offset and dated through
                        // BuchungsMonat(2).
                        if (temp_Saldo.Soll02 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll02;
                            tempBuchungen.WjMonat = 2;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben02 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben02*-1;
                            tempBuchungen.WjMonat = 2;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        // Months 3 to 11 follow the same pattern, each dated through BuchungsMonat
                        // with its own month number.
                        if (temp_Saldo.Soll03 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll03;
                            tempBuchungen.WjMonat = 3;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben03 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben03*-1;
                            tempBuchungen.WjMonat = 3;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll04 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll04;
                            tempBuchungen.WjMonat = 4;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben04 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben04*-1;
                            tempBuchungen.WjMonat = 4;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll05 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll05;
                            tempBuchungen.WjMonat = 5;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben05 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben05*-1;
                            tempBuchungen.WjMonat = 5;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll06 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll06;
                            tempBuchungen.WjMonat = 6;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben06 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben06*-1;
                            tempBuchungen.WjMonat = 6;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll07 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll07;
                            tempBuchungen.WjMonat = 7;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben07 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben07*-1;
                            tempBuchungen.WjMonat = 7;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll08 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll08;
                            tempBuchungen.WjMonat = 8;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben08 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben08*-1;
                            tempBuchungen.WjMonat = 8;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll09 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll09;
                            tempBuchungen.WjMonat = 9;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben09 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben09*-1;
                            tempBuchungen.WjMonat = 9;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll10 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll10;
                            tempBuchungen.WjMonat = 10;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben10 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben10*-1;
                            tempBuchungen.WjMonat = 10;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Soll11 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll11;
                            tempBuchungen.WjMonat = 11;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        if (temp_Saldo.Haben11 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben11*-1;
                            tempBuchungen.WjMonat = 11;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        // Month 12 also holds periods 13 and 14, so those amounts are posted in
                        // the last fiscal month.
                        if (temp_Saldo.Soll12 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Soll12;
                            tempBuchungen.WjMonat = 12;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                        // Example: a Haben12 of 120.00 gives a posting amount of -120.00 with a
                        // document number ending in _12.
                        if (temp_Saldo.Haben12 != 0)
                        {
                            tempBuchungen = new Buchung();
                            tempUnterkonto = new Unterkonto();
                            tempBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                            tempBuchungen.BUCHUNGSKREIS = buchungskreis;
                            tempBuchungen.BUCHUNGSSL = "4";
                            tempBuchungen.AltKonto = ral_AktKonto;
                            tempBuchungen.KONTO = ral_AktNeuKonto;
                            tempBuchungen.UKONTO_KONTO = ral_AktUnterkonto;
                            tempBuchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            tempBuchungen.BETRAG = temp_Saldo.Haben12*-1;
                            tempBuchungen.WjMonat = 12;
                            tempBuchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(tempBuchungen.WjMonat)).ToShortDateString();
                            tempBuchungen.KaldenderJahrMonat = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            tempBuchungen.KaldenderJahrJahr = DateTime.Parse(tempBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                            tempBuchungen.BELEGDATUM = tempBuchungen.BUCHUNGSDATUMTAG;
                            tempBuchungen.BELEGNR = tempBuchungen.KONTO + "_" + tempBuchungen.WjMonat;
                            tempBuchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(tempBuchungen);
                        }
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult shows the error for this account group. OK skips to the next
                    // group; any other answer ends the whole conversion of balances into postings.
                    if (tempBuchungen.ErrorResult(e, zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    // return leaves the remaining account groups unprocessed; postings already in
                    // ListeBuchung stay.
                    return;
                }
            }
        }

        /// <summary>
        /// Builds one balance-list record per account from SaldenlisteDiamant and sorts the three
        /// class lists at the end.
        /// </summary>
        private void Saldenliste(string pathSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same grouping as Buchungen_Saldenliste. Here each account becomes one balance-list
            // record, plus an opening posting when posting records are built one by one.
            var saldenIDs = SaldenlisteDiamant.GroupBy(k => k.Konto);
            foreach (var saldenID in saldenIDs)
            {
                // One Saldo and one Buchung per account group; the Buchung is added at most once,
                // as the opening posting.
                var saldenlisteTemp = new Saldo();
                var unterkontoTemp = new Unterkonto();
                var buchungenTemp = new Buchung();
                
                var salden = new List<TempSaldenliste>();
                int zaehler = 0;
                foreach (var saldo in saldenID)
                {
                    salden.Add(saldo);
                }
                try
                {
                    zaehler = 0;
                    for (; zaehler < salden.Count; zaehler++)
                    {
                        // Account resolution happens once per group, on its first row; later rows
                        // only add to the buckets.
                        if (zaehler == 0)
                        {
                            // Balance records are dated at fiscal-year end, while the opening
                            // postings below are dated at fiscal-year start.
                            saldenlisteTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                            saldenlisteTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                            // Every balance record gets the clearing account as counter account.
                            saldenlisteTemp.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                            saldenlisteTemp.AltKonto = salden[zaehler].Konto.ToString();
                            double DoubleTest = 0;
                            if (double.TryParse(saldenlisteTemp.AltKonto, out DoubleTest))
                            {
                                saldenlisteTemp.AltKonto = DoubleTest.ToString();
                            }
                            // No skip-list check happens for the balance record, so summary
                            // accounts still get a balance line; only the opening posting below
                            // checks the skip list, and only for general-ledger accounts.
                            saldenlisteTemp.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldenlisteTemp.AltKonto, faktoren.KrWechselAktiv);
                            // A converted number like "1200.5" carries a sub-account after the
                            // dot. Only the main account is kept here.
                            string[] doppelpunkt = saldenlisteTemp.KONTO.Split('.');
                            if (doppelpunkt.Length > 1)
                            {
                                saldenlisteTemp.KONTO = doppelpunkt[0];
                            }
                            // NEU_KontoNummernErweiternKonto gets the new number, the old number
                            // and faktoren, and the class decision below reads KONTO after this
                            // call. A non-numeric KONTO throws and the group goes to the catch.
                            saldenlisteTemp.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldenlisteTemp.KONTO),saldenlisteTemp.AltKonto,faktoren);
                        }
                        // The period buckets follow the same rules as in Buchungen_Saldenliste: 0
                        // opening balance, 1 to 12 by month, 13 and 14 added to month 12.
                        if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 0)
                        {
                            saldenlisteTemp.EbSoll += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.EbHaben += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 1)
                        {
                            saldenlisteTemp.Soll01 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben01 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 2)
                        {
                            saldenlisteTemp.Soll02 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben02 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 3)
                        {
                            saldenlisteTemp.Soll03 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben03 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 4)
                        {
                            saldenlisteTemp.Soll04 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben04 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 5)
                        {
                            saldenlisteTemp.Soll05 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben05 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 6)
                        {
                            saldenlisteTemp.Soll06 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben06 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 7)
                        {
                            saldenlisteTemp.Soll07 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben07 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 8)
                        {
                            saldenlisteTemp.Soll08 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben08 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 9)
                        {
                            saldenlisteTemp.Soll09 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben09 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 10)
                        {
                            saldenlisteTemp.Soll10 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben10 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 11)
                        {
                            saldenlisteTemp.Soll11 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben11 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 12)
                        {
                            saldenlisteTemp.Soll12 += Math.Round(salden[zaehler].SollEw,2);
                            saldenlisteTemp.Haben12 += Math.Round(salden[zaehler].HabenEw,2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 13)
                        {
                            saldenlisteTemp.Soll12 += Math.Round(salden[zaehler].SollEw, 2);
                            saldenlisteTemp.Haben12 += Math.Round(salden[zaehler].HabenEw, 2);
                        }
                        else if (Convert.ToInt32(salden[zaehler].PeriodePeriode) == 14)
                        {
                            saldenlisteTemp.Soll12 += Math.Round(salden[zaehler].SollEw, 2);
                            saldenlisteTemp.Haben12 += Math.Round(salden[zaehler].HabenEw, 2);
                        }
                    }
                    // Label comes from the chart of accounts read in Konten. It stays empty when
                    // Konten did not run or the account had no entry.
                    string Beschriftung_Dummy = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldenlisteTemp.KONTO))
                    {
                        Beschriftung_Dummy = Dict_Beschriftungen[saldenlisteTemp.KONTO];
                    }
                    // A missing label leaves BEZEICHNUNG as an empty string rather than null.
                    saldenlisteTemp.BEZEICHNUNG = Beschriftung_Dummy;
                    saldenlisteTemp.EbSaldo = Math.Round(saldenlisteTemp.EbSoll - saldenlisteTemp.EbHaben, 2);
                    // Year movement counts only months 1 to 12. The opening balance is kept apart
                    // and added back only in EndSaldo.
                    saldenlisteTemp.JvkzSoll = Math.Round(saldenlisteTemp.Soll01 + saldenlisteTemp.Soll02 + saldenlisteTemp.Soll03 + saldenlisteTemp.Soll04 + saldenlisteTemp.Soll05 + saldenlisteTemp.Soll06 +
                                                  saldenlisteTemp.Soll07 + saldenlisteTemp.Soll08 + saldenlisteTemp.Soll09 + saldenlisteTemp.Soll10 + saldenlisteTemp.Soll11 + saldenlisteTemp.Soll12,2);
                    // Example: months with debits of 500.00 and 300.00 give JvkzSoll 800.00.
                    saldenlisteTemp.JvkZHaben = Math.Round(saldenlisteTemp.Haben01 + saldenlisteTemp.Haben02 + saldenlisteTemp.Haben03 + saldenlisteTemp.Haben04 + saldenlisteTemp.Haben05 + saldenlisteTemp.Haben06 +
                                                  saldenlisteTemp.Haben07 + saldenlisteTemp.Haben08 + saldenlisteTemp.Haben09 + saldenlisteTemp.Haben10 + saldenlisteTemp.Haben11 + saldenlisteTemp.Haben12,2);
                    // Example: JvkzSoll 800.00 and JvkZHaben 300.00 give JahrBewegung 500.00.
                    saldenlisteTemp.JahrBewegung = Math.Round(saldenlisteTemp.JvkzSoll - saldenlisteTemp.JvkZHaben, 2);
                    // Closing balance = opening + debits − credits. For example, 1249.50 + 800.00
                    // − 300.00 = 1749.50.
                    saldenlisteTemp.EndSaldo = Math.Round(saldenlisteTemp.EbSaldo + saldenlisteTemp.JvkzSoll - saldenlisteTemp.JvkZHaben, 2);
                    // The account class is decided by the new number's range. Up to and including
                    // Neu_Skr_Bis_Sachkonten means general ledger, inside the debtor range means
                    // debtor, and everything else is treated as creditor.
                    if (Convert.ToInt64(saldenlisteTemp.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        saldenlisteTemp.TypKonto = "S";
                        // The record is added before the opening posting is prepared, so any
                        // continue in the posting part still leaves the balance record in the
                        // list.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldenlisteTemp);
                        // An opening posting is created only in single-posting mode
                        // (Aufbereitung_Buchungssatz 0). Mode 1 already created opening postings
                        // in Buchungen_Saldenliste.
                        if (saldenlisteTemp.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            // The opening posting gets BUCHUNGSKREIS 0 and fiscal month 1 and is
                            // dated at Wj_Beginn.
                            buchungenTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungenTemp.BUCHUNGSKREIS = 0;
                            // zaehler equals the row count of the group after the loop, so the
                            // sort and document number hold the number of balance rows, not a
                            // running posting number.
                            buchungenTemp.SortNumber = "Saldovortrag " + zaehler;
                            buchungenTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungenTemp.WjMonat = 1;
                            buchungenTemp.KaldenderJahrMonat = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungenTemp.KaldenderJahrJahr = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungenTemp.AltKonto = saldenlisteTemp.AltKonto;
                            double DoubleTest = 0;
                            if (double.TryParse(buchungenTemp.AltKonto, out DoubleTest))
                            {
                                buchungenTemp.AltKonto = DoubleTest.ToString();
                            }
                            bool Sk = false;
                            if (double.TryParse(buchungenTemp.AltKonto, out DoubleTest))
                            {
                                // Skip and reject checks run only for general-ledger accounts; the
                                // debtor and creditor branches below build their opening postings
                                // without them.
                                Sk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungenTemp.AltKonto).ToString());
                            }
                            else
                            {
                                Sk = kontenrahmen_Alt.SkipKonto_Check(buchungenTemp.AltKonto);
                            }
                            if (Sk)
                            {
                                // The continue skips the rest of this account after the balance
                                // record has already been added. Only the opening posting is
                                // dropped.
                                continue;
                            }
                            buchungenTemp.KONTO = (buchungenTemp.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkontoTemp)).ToString();
                            if (buchungenTemp.Abgelehnt)
                            {
                               ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungenTemp);
                                // A rejected account keeps its balance record but loses its
                                // opening posting.
                                continue;
                            }
                            // Ermitteln_Konto is used only for the skip and reject checks. The
                            // posting keeps the account number already resolved for the balance
                            // record.
                            buchungenTemp.KONTO = saldenlisteTemp.KONTO;
                            buchungenTemp.BETRAG = saldenlisteTemp.EbSaldo;
                            if (buchungenTemp.BETRAG == 0)
                            {
                                continue;
                            }
                            buchungenTemp.BetragSaldovortrag = buchungenTemp.BETRAG;
                            buchungenTemp.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungenTemp.BELEGNR = "Saldovortrag " + zaehler;
                            // General-ledger opening postings offset against Neu_Skr_Sv_Sach with
                            // key 7, dated at fiscal-year start, and BetragSaldovortrag repeats
                            // the amount.
                            buchungenTemp.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchungenTemp.BUCHUNGSSL = "7";
                            buchungenTemp.BUCHUNGSTEXT = "Saldovortrag";
                            buchungenTemp.TypKonto = "S";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungenTemp);
                        }
                    }
                    else if (Convert.ToInt64(saldenlisteTemp.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(saldenlisteTemp.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // The debtor range check uses the converted number and is inclusive at
                        // both ends.
                        saldenlisteTemp.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldenlisteTemp);
                        if (saldenlisteTemp.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            buchungenTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungenTemp.BUCHUNGSKREIS = 0;
                            buchungenTemp.SortNumber = "Saldovortrag " + zaehler;
                            buchungenTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungenTemp.WjMonat = 1;
                            buchungenTemp.KaldenderJahrMonat = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungenTemp.KaldenderJahrJahr = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Year.ToString();
                            // Convert.ToInt64 on AltKonto throws for non-numeric old numbers. The
                            // catch then asks the user whether to continue.
                            buchungenTemp.AltKonto = Convert.ToInt64(saldenlisteTemp.AltKonto).ToString();
                            // The posting keeps the number already resolved for the balance
                            // record.
                            buchungenTemp.KONTO = saldenlisteTemp.KONTO;
                            buchungenTemp.BETRAG = saldenlisteTemp.EbSaldo;
                            if (buchungenTemp.BETRAG == 0)
                            {
                                continue;
                            }
                            buchungenTemp.BetragSaldovortrag = buchungenTemp.BETRAG;
                            buchungenTemp.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungenTemp.BELEGNR = "Saldovortrag " + zaehler;
                            // Debtor opening postings offset against the debtor carryforward
                            // account.
                            buchungenTemp.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchungenTemp.BUCHUNGSSL = "7";
                            buchungenTemp.BUCHUNGSTEXT = "Saldovortrag";
                            buchungenTemp.TypKonto = "D";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungenTemp);
                        }
                    }
                    else
                    {
                        // Example: with a general-ledger limit of 9999 and debtors from 10000 to
                        // 69999, a converted 70000 is neither and is filed as a creditor.
                        saldenlisteTemp.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldenlisteTemp);
                        if (saldenlisteTemp.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            buchungenTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchungenTemp.BUCHUNGSKREIS = 0;
                            buchungenTemp.SortNumber = "Saldovortrag " + zaehler;
                            buchungenTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            buchungenTemp.WjMonat = 1;
                            buchungenTemp.KaldenderJahrMonat = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungenTemp.KaldenderJahrJahr = DateTime.Parse(buchungenTemp.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungenTemp.AltKonto = Convert.ToInt64(saldenlisteTemp.AltKonto).ToString();
                            buchungenTemp.KONTO = saldenlisteTemp.KONTO;
                            buchungenTemp.BETRAG = saldenlisteTemp.EbSaldo;
                            if (buchungenTemp.BETRAG == 0)
                            {
                                continue;
                            }
                            buchungenTemp.BetragSaldovortrag = buchungenTemp.BETRAG;
                            buchungenTemp.BELEGDATUM = faktoren.Wj_Beginn;
                            buchungenTemp.BELEGNR = "Saldovortrag " + zaehler;
                            // Creditor opening postings offset against the creditor carryforward
                            // account.
                            buchungenTemp.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchungenTemp.BUCHUNGSSL = "7";
                            buchungenTemp.BUCHUNGSTEXT = "Saldovortrag";
                            buchungenTemp.TypKonto = "K";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungenTemp);
                        }
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult gets the row reached in the group; OK skips to the next account,
                    // and any other answer returns before the sorting below.
                    if (saldenlisteTemp.ErrorResult(e, zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            // Sorting converts KONTO to Int64, so a non-numeric account number that got into a
            // list throws here. There is no catch in this method around the sorting.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Builds one open item per row of the open-items file through the Dict_Offeneposten column
        /// map, files it by class, and sorts the three class lists by account and document date.
        /// </summary>
        private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var daten_OpListen = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { "," }, encoding);
            var zaehler = 0;
            foreach (var felder_OpListen in daten_OpListen)
            {
                zaehler++;
                // zaehler_Felder is reused as the column index for every lookup in the row.
                var zaehler_Felder = 0;
                var opTemp = new OffenerPosten();
                try
                {
                    // Open items get today's date as booking date, and key 90.
                    opTemp.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                    opTemp.MANDANT = faktoren.Mandant_Nummer_Neu;
                    opTemp.BUCHUNGSSL = "90";
                    string[] doppelpunkt;
                    string BeschriftungDummy;
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Kontonummer", out zaehler_Felder))
                    {
                        opTemp.AltKonto = felder_OpListen[zaehler_Felder].Replace("\"", "");
                        double DoubleTest = 0;
                        if (double.TryParse(opTemp.AltKonto, out DoubleTest))
                        {
                            opTemp.AltKonto = DoubleTest.ToString();
                        }
                    }
                    else
                    {
                        // Without a Kontonummer column every row is skipped.
                        continue;
                    }
                    // Person accounts are converted with the general-ledger converter too. A
                    // sub-account after the dot is cut off.
                    opTemp.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(opTemp.AltKonto, faktoren.KrWechselAktiv);
                    doppelpunkt = opTemp.KONTO.Split('.');
                    if (doppelpunkt.Length > 1)
                    {
                        opTemp.KONTO = doppelpunkt[0];
                    }
                    // A non-numeric converted account throws in Convert.ToInt64, and the row goes
                    // to ErrorResult with its row number.
                    opTemp.NEU_KontoNummernErweiternKonto(Convert.ToInt64(opTemp.KONTO), opTemp.AltKonto, faktoren);
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegdatum", out zaehler_Felder))
                    {
                        // Dates stay as text here; the sorting at the end parses BELEGDATUM.
                        opTemp.BELEGDATUM = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer", out zaehler_Felder))
                    {
                        opTemp.BELEGNR = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("InterneBelegnummer", out zaehler_Felder))
                    {
                        opTemp.BELEGNR2 = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    // Sign handling matches the other readers: a minus anywhere negates. Example:
                    // 99,90- under a German culture gives -99.90. Without a Betrag column the
                    // amount keeps its default.
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Betrag", out zaehler_Felder))
                    {
                        if (felder_OpListen[zaehler_Felder].Replace("\"", "").Contains("-"))
                        {
                            opTemp.BETRAG = Convert.ToDouble(felder_OpListen[zaehler_Felder].Replace("\"", "").Replace("-", string.Empty))*-1;
                        }
                        else
                        {
                            opTemp.BETRAG = Convert.ToDouble(felder_OpListen[zaehler_Felder].Replace("\"", ""));
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Waehrung", out zaehler_Felder))
                    {
                        opTemp.WAEHRUNGSID = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Infogegenkonto", out zaehler_Felder))
                    {
                        // The old counter account is stored unconverted; GEGENKONTO is set below
                        // from faktoren by class.
                        opTemp.AltGegenKonto = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Text", out zaehler_Felder))
                    {
                        opTemp.BUCHUNGSTEXT = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Valuta", out zaehler_Felder))
                    {
                        opTemp.VALUTADATUM = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faellig", out zaehler_Felder))
                    {
                        opTemp.FaelligkeitsDatum = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Klasse", out zaehler_Felder))
                    {
                        opTemp.TypKonto = felder_OpListen[zaehler_Felder].Replace("\"", "");
                    }
                    // Labels are looked up by the converted number, so they exist only when Konten
                    // ran and stored that number.
                    BeschriftungDummy = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(opTemp.KONTO))
                    {
                        BeschriftungDummy = Dict_Beschriftungen[opTemp.KONTO];
                    }
                    opTemp.KURZBEZ = BeschriftungDummy;
                    // The class field decides the list, in either letter case. Anything other than
                    // "S" or "D", including an empty field, is treated as a creditor.
                    if (string.Equals(opTemp.TypKonto, "S", StringComparison.OrdinalIgnoreCase))
                    {
                        opTemp.TypKonto = "S";
                        // Each class has its own clearing account from faktoren as counter
                        // account.
                        opTemp.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
                        thirdPartyProvidersImport.ListeOpSachkonten.Add(opTemp);
                        // Each item goes into ListeOffenePosten as well as its class list; both
                        // hold the same object, so a later change through one list shows in the
                        // other.
                        thirdPartyProvidersImport.ListeOffenePosten.Add(opTemp);
                    }
                    else if (string.Equals(opTemp.TypKonto, "D", StringComparison.OrdinalIgnoreCase))
                    {
                        opTemp.TypKonto = "D";
                        opTemp.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                        thirdPartyProvidersImport.ListeOpDebitoren.Add(opTemp);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(opTemp);
                    }
                    else
                    {
                        opTemp.TypKonto = "K";
                        opTemp.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                        thirdPartyProvidersImport.ListeOpKreditoren.Add(opTemp);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(opTemp);
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult gets the 1-based row number; any answer other than OK returns
                    // before the lists are sorted.
                    if (opTemp.ErrorResult(e, zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            // The parsed rows are released before sorting.
            daten_OpListen.Clear();
            // Sorting needs a numeric account and a readable document date on every item.
            // Otherwise it throws, and this method does not catch it.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpSachkonten = thirdPartyProvidersImport.ListeOpSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
        }
    }
}
