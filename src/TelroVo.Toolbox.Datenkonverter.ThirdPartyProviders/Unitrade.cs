/*
 * Reads a semicolon-separated export set (an account master file, a postings file, a trial balance
 * file and an index XML) and turns it into the converter's account, posting and balance lists.
 * CanConvert and SetControls tell the caller whether this provider applies.
 * MandantenstammAusWirtschaftsjahr then builds one client master record from the index XML and the
 * account file, including the numbers of key accounts and the digit lengths of personal accounts.
 * DatenEinlesen later finds the files under faktoren.Path_Import and runs StammkontenStamm first,
 * because it refills kontenrahmen_Alt.dictSkipkonten, which both posting readers consult through
 * SkipKonto_Check. Postings come either from the postings file or from the trial balance, and the
 * trial balance is finally read again as balances. Row errors go through each record's
 * ErrorResult, whose answer decides between skipping the row and abandoning the file.
 */
using System;
using System.Collections.Generic;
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
    /// Implements IThirdPartyProvider; most members are fixed answers the converter reads to
    /// enable, disable or preset its options, and the real work sits in the import methods at the
    /// end.
    /// </summary>
    public class Unitrade : IThirdPartyProvider
    {
        #region interface

        /// <summary>
        /// Matches what the posting readers do: every ordinary posting is booked against
        /// faktoren.Neu_Skr_VerrechnungsKonto rather than its own contra account.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Each option comes as an Enabled/Checked pair; the pairs returning true/true are the
        /// parts this reader actually imports (postings, debtors, general ledger, creditors,
        /// accounts, trial balances).
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// Checked but not enabled, so the client master is always taken and cannot be switched
        /// off; open item lists and asset accounting are both disabled and unchecked.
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
        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        /// <summary>
        /// Every file read in this class goes through this encoding, both File.ReadAllLines and
        /// Faktoren.PrepareData; it defaults to Windows code page 1252 and can be replaced by the
        /// caller.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Prefix values of zero go together with all prefix options being disabled above.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// The class does not override ToString, so this is the full type name including namespace;
        /// callers below take Split('.').Last() to get only the class name for Provider and error
        /// texts.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }


        /// <summary>
        /// Returns true only when the given paths together contain at least one file name with
        /// "buch", one with "_kto.csv" and one with "index.xml", compared in lower case on the file
        /// name alone, not the directory. One file may satisfy several tests. Example: a list
        /// holding a postings file, an account file and index.xml gives true; the same list without
        /// index.xml gives false; an empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string start_Buch = "buch";
            string start_Sach = "_kto.csv";
            string start_Index = "index.xml";

            bool pruefer_Buch = false;
            bool pruefer_Sach = false;
            bool pruefer_Index = false;


            foreach (var entry in FremdanbieterInfos)
            {
                FileInfo selectedFileInfo = new FileInfo(entry);

                if (selectedFileInfo.Name.ToLower().Contains(start_Buch))
                {
                    pruefer_Buch = true;
                }
                if (selectedFileInfo.Name.ToLower().Contains(start_Sach))
                {
                    pruefer_Sach = true;
                }
                if (selectedFileInfo.Name.ToLower().Contains(start_Index))
                {
                    pruefer_Index = true;
                }
            }

            return pruefer_Buch && pruefer_Sach && pruefer_Index;
        }

        /// <summary>
        /// The single name returned here is the only one SetControls accepts.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "Unitrade" };
        }

        /// <summary>
        /// True only when ProviderName equals a name from EmbeddedProvider exactly, with
        /// case-sensitive comparison; any other name, including null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool provider = false;

            foreach (var themen in EmbeddedProvider())
            {
                if (themen == ProviderName)
                {
                    provider = true;
                    break;
                }
            }
            return provider;
        }

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm; an empty Mandantennummer together
        /// with Result false marks a failed detection. Steps: optional manual check, refusal when
        /// several postings files exist, name and town from the index XML, client number and key
        /// accounts from the account file, account number lengths, then stored data from
        /// dtb_mandant2.csv if present.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();


            FileInfo IndexPath;
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // In manual mode FremdanbieterCheckManuell decides and its outcome is read from
            // mandantenstamm.Result; any other ErkennungArt skips the check and sets Result to
            // true.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else
                mandantenstamm.Result = true;

            if (!mandantenstamm.Result)
            {
                // A failed check with the answer "OK" returns at once with an empty client number;
                // any other answer falls through to the end and returns the record as it stands.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    MandantenstammListe.Add(mandantenstamm);
                    return MandantenstammListe;
                }
            }
            else
            {
                List<String> wj_check = new List<string>();
                // Counts files ending in "buch.csv" anywhere below the folder. More than one means
                // several fiscal years were selected together, which is reported through
                // Error_AnzahlJahre_Result and answered with a failed record. Zero such files does
                // not stop the method.
                wj_check = Directory.EnumerateFiles(PathZeitraum, "*buch.csv", SearchOption.AllDirectories).ToList();

                if (wj_check.Count > 1)
                {
                    var chk = mandantenstamm.Error_AnzahlJahre_Result(wj_check.Count, NameDerKlasse.Split('.').Last()).ToString();
                    wj_check.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    MandantenstammListe.Add(mandantenstamm);

                    return MandantenstammListe;
                }

                try
                {
                    // The break at the end of the loop body means only the first file matching
                    // "index*.xml" is read. The pattern also accepts names such as index2.xml,
                    // while CanConvert looks for "index.xml" in the name.
                    foreach (string sFile in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
                    {
                        IndexPath = new FileInfo(sFile);

                        List<string> result = new List<string>();
                        XmlDocument xmlCheck = new XmlDocument();
                        xmlCheck.Load(IndexPath.FullName);

                        // InnerXml keeps entity encoding, so "&amp;" reaches the split literally
                        // and is turned into "und" below.
                        XmlNodeList nodeList = xmlCheck.DocumentElement.GetElementsByTagName("DataSupplier");
                        {
                            // Removing every "/" turns closing tags into opening tags so one split
                            // on the three tag names isolates the values. Example: "<Name>A &amp;
                            // B</Name><Location>Town</Location>" becomes "<Name>A &amp;
                            // B<Name><Location>Town<Location>", which splits into "", "A &amp; B",
                            // "", "Town", "", so index 1 holds the name and index 3 the town.
                            // Slashes inside the values are removed too.
                            for (int i = 0; i < nodeList.Count; i++)
                                result.Add(nodeList[i].InnerXml.Replace("/", ""));


                            for (var index = 0; index < result.Count; index++)
                            {
                                string[] data = { "<Name>", "<Location>", "<Comment>" };
                                // Only the first DataSupplier is used because of the break below;
                                // an element lacking these tags yields fewer parts and the index
                                // access throws into the catch below.
                                var ergebnis = result[index].Split(data, StringSplitOptions.None);
                                var name1 = ergebnis[1].Replace("&amp;", "und");

                                var ort_wert = ergebnis[3];

                                mandantenstamm.Name1 = name1;
                                mandantenstamm.Kurzbezeichnung = name1;
                                mandantenstamm.Ort = ort_wert;
                                mandantenstamm.PathOriginalFibu = IndexPath.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                break;
                            }
                        }

                        break;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while reading the XML is only shown as a notice; the method goes
                    // on with name, town and path left unset.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    List<string> temp_liste_1 = new List<string>();
                    List<string> temp_suche = new List<string>();

                    // Only the first "*_kto.csv" file found is used; without one, client number,
                    // key accounts and lengths are all left unset.
                    temp_liste_1 = Directory.EnumerateFiles(PathZeitraum, "*_kto.csv", SearchOption.AllDirectories).ToList();
                    if (temp_liste_1.Count > 0)
                    {
                        // Column 5 holds the account description and column 0 the account number,
                        // the same layout StammkontenStamm reads as item[5] and item[0].
                        int i_MndtKzl = 5;
                        int i_mdnr = 0;

                        string kurzz_1 = string.Empty;
                        string kurzz_2 = string.Empty;
                        string kurzz_3 = string.Empty;
                        string kurzz_4 = string.Empty;
                        string kurzz_5 = string.Empty;
                        string kurzz_6 = string.Empty;
                        string kurzz_7 = string.Empty;


                        temp_suche = File.ReadAllLines(temp_liste_1[0], encoding).ToList();

                        // The client number is taken from the second column of the first line
                        // only, quotes removed; an empty file leaves it unchanged.
                        foreach (var item in temp_suche)
                        {
                            mandantenstamm.Mandantennummer = item.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            break;
                        }

                        // Sachkonto
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            // Each of the seven searches takes the first row whose lower-case
                            // description starts with the given prefix, reads column 0 and
                            // round-trips it through Int64 to drop leading zeros, e.g. "0001200"
                            // becomes "1200". A prefix with no match leaves its variable empty. A
                            // non-numeric number or a row with fewer than six fields throws into
                            // the catch below, which shows the message and skips every later step
                            // of this block including the length detection.
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                kurzz_1 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_1 = Convert.ToString(Convert.ToInt64(kurzz_1));
                                break;
                            }
                        }

                        // Debitor
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                kurzz_2 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_2 = Convert.ToString(Convert.ToInt64(kurzz_2));
                                break;
                            }
                        }

                        // Sachkonto
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                kurzz_3 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_3 = Convert.ToString(Convert.ToInt64(kurzz_3));
                                break;
                            }
                        }

                        // Sachkonto
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kurzz_4 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_4 = Convert.ToString(Convert.ToInt64(kurzz_4));
                                break;
                            }
                        }

                        // Sachkonto
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                kurzz_6 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_6 = Convert.ToString(Convert.ToInt64(kurzz_6));
                                break;
                            }
                        }

                        // Sachkonto
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                kurzz_5 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_5 = Convert.ToString(Convert.ToInt64(kurzz_5));
                                break;
                            }
                        }

                        // Kreditor
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            if (temp_suche[i].Split(';').ElementAt(i_MndtKzl).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                kurzz_7 = temp_suche[i].Split(';').ElementAt(i_mdnr).Replace("\"", string.Empty);
                                kurzz_7 = Convert.ToString(Convert.ToInt64(kurzz_7));
                                break;
                            }
                        }

                        // The values go in the order bank, receivables, transit, cash, edv,
                        // carry-forward, payables, so kurzz_6 comes before kurzz_5; this order
                        // must follow SkrParameter's parameters if variables are renamed.
                        mandantenstamm.SkrParameter(mandantenstamm, kurzz_1, kurzz_2, kurzz_3, kurzz_4, kurzz_6, kurzz_5, kurzz_7);


                        // Personenkonten
                        List<int> listLaenge = new List<int>();
                        List<int> listLaengeDeb = new List<int>();
                        List<int> listLaengeKred = new List<int>();

                        // Collects the digit length of every account number after numeric
                        // normalisation, e.g. "00012345" parses to 12345 and counts as 5. Column 6
                        // "d" adds the length to the debtor list and "k" to the creditor list;
                        // every row, general ledger accounts included, also goes into listLaenge.
                        for (int i = 0; i < temp_suche.Count; i++)
                        {
                            string temp_laenge = temp_suche[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double z;
                            if (double.TryParse(temp_laenge, out z))
                            {
                                temp_laenge = z.ToString();
                            }

                            var istDebitor = temp_suche[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("d");
                            var istKreditor = temp_suche[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("k");

                            if (istDebitor)
                                listLaengeDeb.Add(temp_laenge.Length);
                            else if (istKreditor)
                                listLaengeKred.Add(temp_laenge.Length);

                            listLaenge.Add(temp_laenge.Length);
                        }

                        // Personen_Laengen evaluates the three length lists and sets Result; a
                        // false Result returns a failed record with an empty client number.
                        mandantenstamm.Personen_Laengen(mandantenstamm, listLaengeDeb, listLaengeKred, listLaenge);
                        if (!mandantenstamm.Result)
                        {
                            mandantenstamm.Mandantennummer = string.Empty;
                            MandantenstammListe.Add(mandantenstamm);
                            return MandantenstammListe;
                        }

                        // Only when Personen_Laengen produced a length is it marked as determined
                        // from the data.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                        {
                            mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                        }

                        listLaengeDeb.Clear();
                        listLaengeKred.Clear();
                        listLaenge.Clear();
                    }


                    temp_liste_1.Clear();
                    temp_suche.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // Runs whenever no earlier return happened, even if the blocks above failed; every
                // dtb_mandant2.csv found below the folder is passed on.
                List<string> tempDebKred = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (tempDebKred.Count > 0)
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, tempDebKred);

            }

            MandantenstammListe.Add(mandantenstamm);
            return MandantenstammListe;
        }

        /// <summary>
        /// Scans every csv below faktoren.Path_Import and keeps one path per kind. A later match of
        /// the same kind overwrites an earlier one, so the last file in enumeration order wins. The
        /// "_kto.csv" test comes first, so a file whose name contains both "buch" and "_kto.csv"
        /// counts only as the account file.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo selectedFileInfo;
            var path_StammKonten = string.Empty;
            var path_Buchungen = string.Empty;
            var path_Saldenliste = string.Empty;

            foreach (var entry_Mappen in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                selectedFileInfo = new FileInfo(entry_Mappen);
                string startName = selectedFileInfo.Name.ToLower();

                if (startName.Contains("_kto.csv"))
                {
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                        path_StammKonten = selectedFileInfo.FullName;
                }
                else if (startName.Contains("buch"))
                {
                    if (faktoren.Chk_Buchungen)
                        path_Buchungen = selectedFileInfo.FullName;
                }
                else if (startName.Contains("susa") && faktoren.Chk_Saldenlisten)
                {
                    path_Saldenliste = selectedFileInfo.FullName;
                }
            }

            // Master accounts are read first because StammkontenStamm rebuilds dictSkipkonten,
            // which Buchungsdatei and Buchungen_Saldenliste use to drop postings on collective
            // accounts.
            if (!string.IsNullOrEmpty(path_StammKonten))
                StammkontenStamm(path_StammKonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Aufbereitung_Buchungssatz 0 takes postings from the postings file, 1 derives them
            // from the trial balance; any other value imports no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchungen))
                    Buchungsdatei(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                Buchungen_Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            // Balances are read last and only when a "susa" file was found with Chk_Saldenlisten
            // set.
            if (!string.IsNullOrEmpty(path_Saldenliste))
                Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Imports the account master file row by row. Columns used: 0 number, 5 description, 6
        /// type (S, D, anything else counts as creditor), 14 collective account, 16 to 18 name
        /// lines, 19 country, 20 town, 21 street. Collective accounts of personal accounts are
        /// gathered into dictSkipkonten, and the four result lists are sorted by number at the end.
        /// </summary>
        private void StammkontenStamm(string path, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Starting from an empty skip list means only the collective accounts of this file
            // plus the three fixed numbers added below are skipped later.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            List<string[]> temp_list = new List<string[]>();
            temp_list = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int i = 0;
            foreach (var item in temp_list)
            {
                // i counts rows from 1 and is handed to ErrorResult so the failing row can be
                // named.
                i = i + 1;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    sachkonto.AltKonto = item[0].Replace("\"", string.Empty);

                    double z;
                    // Numeric normalisation drops leading zeros, e.g. "00420" becomes "420", so
                    // the number matches the chart lookups.
                    if (double.TryParse(sachkonto.AltKonto, out z))
                    {
                        sachkonto.AltKonto = z.ToString();
                    }

                    // The general ledger mapping runs for every row, personal accounts included. A
                    // non-numeric result rejects the row: without a chart change it is marked
                    // Abgelehnt and listed as a hint, with a chart change it is dropped silently.
                    // A result containing a dot such as "1200.5" still parses and passes.
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(sachkonto.KONTO, out z))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                            continue;
                    }

                    sachkonto.BEZEICHNUNG = item[5].Replace("\"", string.Empty).TrimEnd();
                    sachkonto.KURZBEZ = sachkonto.BEZEICHNUNG;
                    sachkonto.TypKonto = item[6].Replace("\"", string.Empty).TrimEnd();

                    // Personenkonto
                    personenkonto.SATZART = sachkonto.SATZART;
                    personenkonto.BUCHUNGSDATUMTAG = sachkonto.BUCHUNGSDATUMTAG;
                    personenkonto.MANDANT = sachkonto.MANDANT;
                    personenkonto.KURZBEZ = sachkonto.KURZBEZ;

                    // Type "s" marks a general ledger account; the test is case-insensitive and
                    // the type is rewritten as upper-case "S" before the account is stored.
                    if (sachkonto.TypKonto.ToLower() == "s")
                    {
                        // A mapped number with a dot carries a subaccount: "1200.5" gives KONTO
                        // "1200" and subaccount "5" with the account's description. The main
                        // account's names are then blanked so the text sits only on the
                        // subaccount, and the subaccount is stored only if
                        // UnterkontoSachkontoErmitteln marked it "UK".
                        var temp_unterkonto_split = sachkonto.KONTO.Split('.');
                        if (temp_unterkonto_split.Length > 1)
                        {
                            sachkonto.KONTO = temp_unterkonto_split[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                faktoren.Wj_Beginn, temp_unterkonto_split[1], sachkonto.BEZEICHNUNG, temp_unterkonto_split[0]);

                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        // Sachkonto_Nummern_Erweitern adjusts the general ledger number using the
                        // settings in faktoren before the account is stored.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);

                        sachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    else if (sachkonto.TypKonto.ToLower() == "d")
                    {
                        // Debtor rows are mapped through the personal account chart, not the
                        // general ledger chart used for the rejection test above.
                        personenkonto.TypKonto = "D";

                        personenkonto.AltKonto = sachkonto.AltKonto;
                        if (double.TryParse(personenkonto.AltKonto, out z))
                        {
                            personenkonto.AltKonto = z.ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A multiplier above 1 scales the mapped number, e.g. 10001 with
                        // multiplier 10 becomes 100010; a non-numeric mapped number throws into
                        // the row catch.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        personenkonto.BEZEICHNUNG = item[16].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG2 = item[17].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG3 = item[18].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.LAND = item[19].Replace("\"", string.Empty).TrimEnd();
                        // A country value of two or more characters is also copied as the ISO
                        // code; shorter values leave LandIsoCode unset.
                        if (personenkonto.LAND.Length >= 2)
                        {
                            personenkonto.LandIsoCode = personenkonto.LAND.Replace("\"", "");
                        }
                        personenkonto.ORT = item[20].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.STRASSE = item[21].Replace("\"", string.Empty).TrimEnd();

                        // The raw collective account from column 14 is registered in the skip list
                        // before mapping, so later postings on that old number are ignored. The
                        // mapped value then loses any ".subaccount" suffix and, when not empty, is
                        // adjusted by VerdichtungskontoErweitern.
                        personenkonto.VERDICHTKONTO = item[14].Replace("\"", string.Empty);
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        var temp_verdichtung = personenkonto.VERDICHTKONTO.Split('.');
                        if (temp_verdichtung.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = temp_verdichtung[0];
                        }
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        // Every type other than "s" and "d", an empty one included, is treated as
                        // a creditor.
                        personenkonto.TypKonto = "K";

                        personenkonto.AltKonto = sachkonto.AltKonto;
                        // The "2" test runs before the leading-zero normalisation, so "20005"
                        // becomes "5020005" while "020005" is not shifted.
                        if (personenkonto.AltKonto.StartsWith("2"))
                        {
                            personenkonto.AltKonto = Convert.ToString(Convert.ToInt64(personenkonto.AltKonto) + 5000000);
                        }

                        if (double.TryParse(personenkonto.AltKonto, out z))
                        {
                            personenkonto.AltKonto = z.ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // A creditor number outside the target creditor range triggers
                        // Error_Multiplizieren. "OK" lists the account as a hint and skips it; any
                        // other answer returns from the method immediately, which also skips the
                        // fixed skip-list entries and the sorting below.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                           Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            return;
                        }

                        personenkonto.BEZEICHNUNG = item[16].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG2 = item[17].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG3 = item[18].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.LAND = item[19].Replace("\"", string.Empty).TrimEnd();
                        if (personenkonto.LAND.Length >= 2)
                        {
                            personenkonto.LandIsoCode = personenkonto.LAND.Replace("\"", "");
                        }
                        personenkonto.ORT = item[20].Replace("\"", string.Empty).TrimEnd();
                        personenkonto.STRASSE = item[21].Replace("\"", string.Empty).TrimEnd();

                        // Same collective account handling as for debtors: raw number into the
                        // skip list, then mapping, suffix removal and adjustment.
                        personenkonto.VERDICHTKONTO = item[14].Replace("\"", string.Empty);
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        var temp_verdichtung = personenkonto.VERDICHTKONTO.Split('.');
                        if (temp_verdichtung.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = temp_verdichtung[0];
                        }
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult receives the exception and row number; "OK" skips the row, any
                    // other answer abandons the rest of the file, including the fixed skip-list
                    // entries and the sorting.
                    var test_nummer = sachkonto.ErrorResult(ex, i);
                    if (test_nummer.ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            temp_list.Clear();

            // These three old account numbers are always added to the skip list, in addition to
            // the collective accounts found above.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90018"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("90018", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90085"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("90085", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90093"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("90093", 0);
            }

            try
            {
                // Sorting converts every KONTO to Int64; a non-numeric number throws, the message
                // is shown, and that list and the ones after it stay in input order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }
        }

        /// <summary>
        /// Imports single postings. Columns used: 4 document date, 5 posting date, 6 account, 7
        /// contra account, 8 and 9 document numbers, 13 free text, 14 amount, 15 posting text, 16
        /// side. Each kept row becomes one posting against either a carry-forward account or the
        /// clearing account.
        /// </summary>
        private void Buchungsdatei(string path, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
                ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules, so "1234.56" reads as 1234.56; dates below use
            // DateTime.Parse with the current culture.
            var culture = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> temp_list = new List<string[]>();
            temp_list = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int i = 0;
            foreach (var item in temp_list)
            {
                i = i + 1;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The account is normalised and, if numeric, checked against the skip list in
                    // its Int64 form; non-numeric accounts are checked as they stand. Skipped rows
                    // are dropped without a hint.
                    buchung.AltKonto = item[6].Replace("\"", string.Empty);

                    double z;
                    if (double.TryParse(buchung.AltKonto, out z))
                    {
                        buchung.AltKonto = z.ToString();
                    }

                    var test_konto = false;
                    if (double.TryParse(buchung.AltKonto, out z))
                    {
                        test_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        test_konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (test_konto)
                    {
                        continue;
                    }

                    // Ermitteln_Konto works out the target account for this posting and may mark
                    // it Abgelehnt; rejected postings are listed as hints and not imported.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // The raw contra account is kept in free field 1 and its mapped form in free
                    // field 2; free field 2 is what the carry-forward tests below compare against.
                    buchung.AltGegenkonto = item[7].Replace("\"", string.Empty);
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);

                    // Dashes are replaced by dots before parsing; WjMonat is the month within the
                    // fiscal year counted from Wj_Beginn, and the calendar month and year come
                    // from the same date.
                    buchung.BUCHUNGSDATUMTAG = item[5].Replace("\"", string.Empty).Replace("-", ".");
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR = item[8].Replace("\"", string.Empty);
                    buchung.BELEGNR2 = item[9].Replace("\"", string.Empty);

                    buchung.BELEGDATUM = item[4].Replace("\"", string.Empty).Replace("-", ".");

                    buchung.BU_FREIESFELD3 = item[13].Replace("\"", string.Empty).TrimEnd();
                    // A free text of "0,00" counts as empty.
                    if (buchung.BU_FREIESFELD3.Equals("0,00"))
                    {
                        buchung.BU_FREIESFELD3 = string.Empty;
                    }

                    buchung.BUCHUNGSTEXT = item[15].Replace("\"", string.Empty);

                    var temp_betrag = item[14].Replace("\"", string.Empty);

                    // A minus sign anywhere makes the amount negative and records it as credit,
                    // otherwise it is debit; e.g. "-12.50" gives -12.5 in BETRAG and BetragHaben.
                    // Zero amounts are dropped after parsing.
                    if (temp_betrag.Contains("-"))
                    {
                        buchung.BETRAG = Convert.ToDouble((temp_betrag.Replace("-", string.Empty)), culture) * -1;
                        buchung.BetragHaben = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.BETRAG = Convert.ToDouble(temp_betrag, culture);
                        buchung.BetragSoll = buchung.BETRAG;
                    }

                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }


                    // Side "h" flips the sign once more, so "-12.50" with "H" ends as BETRAG 12.5
                    // while BetragHaben keeps -12.5 from before the flip.
                    buchung.BetragVorzeichen = item[16].Replace("\"", string.Empty);
                    if (buchung.BetragVorzeichen.ToLower() == "h")
                    {
                        buchung.BETRAG = buchung.BETRAG * (-1);
                    }

                    // A contra account equal to the general carry-forward account makes this a
                    // carry-forward posting with key "7": the contra account becomes the debtor,
                    // creditor or general carry-forward account depending on which target range
                    // KONTO falls in, debit and credit are zeroed and the amount moves to
                    // BetragSaldovortrag.
                    if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Deb.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Kred.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else
                    {
                        // All other postings get key "4" against the clearing account; the
                        // original contra account survives only in the free fields.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // Same error handling as for accounts: "OK" skips the row, any other answer
                    // ends the import of this file.
                    var test_nummer = buchung.ErrorResult(ex, i);
                    if (test_nummer.ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            temp_list.Clear();
        }

        /// <summary>
        /// Derives postings from the trial balance, skipping its header line. Columns used: 0
        /// account, 2 opening amount, 3 side "s" or "h", 8 year debit total, 9 year credit total.
        /// Each row can yield up to three postings: an opening carry-forward, one debit total and
        /// one credit total.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren,
                  Kontenrahmen kontenrahmen_Alt,
                            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> temp_list = new List<string[]>();
            temp_list = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int i = 0;
            foreach (var item in temp_list.Skip(1))
            {
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // The posting area stays 0 for every posting built here.
                int buchungskreis = 0;
                string temp_altkonto = string.Empty, temp_konto = string.Empty, temp_ukonto = string.Empty;

                i = i + 1;
                try
                {
                    // Rows with an empty account are skipped, e.g. blank or total lines.
                    if (string.IsNullOrEmpty(item[0].Replace("\"", "")))
                    {
                        continue;
                    }
                    buchung.AltKonto = item[0].Replace("\"", string.Empty);
                    double z;
                    if (double.TryParse(buchung.AltKonto, out z))
                    {
                        buchung.AltKonto = z.ToString();
                    }

                    var test_konto = false;
                    if (double.TryParse(buchung.AltKonto, out z))
                    {
                        test_konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        test_konto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (test_konto)
                    {
                        continue;
                    }

                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // Mapped numbers are saved because buchung is replaced by fresh instances for
                    // each posting built below.
                    temp_altkonto = buchung.AltKonto;
                    temp_konto = buchung.KONTO;
                    temp_ukonto = buchung.UKONTO_KONTO;

                    // Rows whose mapped account is itself a carry-forward account yield no
                    // postings.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    saldo.VorzeichenEB = item[3].Replace("\"", "");
                    if (saldo.VorzeichenEB.ToLower() == "s")
                    {
                        // Without a culture argument these amounts are parsed with the current
                        // culture, unlike the en-US amounts of the postings file. A side other
                        // than "s" or "h" leaves both parts at 0.
                        saldo.EbSoll = Convert.ToDouble(item[2].Replace("\"", ""));
                    }
                    else if (saldo.VorzeichenEB.ToLower() == "h")
                    {
                        saldo.EbHaben = Convert.ToDouble(item[2].Replace("\"", ""));
                    }

                    // The opening balance is debit minus credit rounded to cents, e.g. "100,50"
                    // with side "h" gives -100.5 in a German culture; zero creates no opening
                    // posting.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    if (saldo.EbSaldo != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "7";

                        buchung.AltKonto = temp_altkonto;
                        buchung.KONTO = temp_konto;
                        buchung.UKONTO_KONTO = temp_ukonto;

                        // The contra account is chosen by scaling the old number with the
                        // multipliers: within the general ledger upper bound it gets the general
                        // carry-forward account, within the debtor range the debtor one, otherwise
                        // the creditor one. A non-numeric old number throws into the row catch.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        buchung.BETRAG = saldo.EbSaldo;
                        // Opening postings always fall in fiscal month 1, dated by
                        // BuchungsMonat(1), with document number "KONTO_1".
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The year's debit total becomes a single posting with key "4" against the
                    // clearing account, in the month Saldo_LetzterMonat_WjMonat returns for the
                    // new posting's initial WjMonat.
                    saldo.JvkzSoll = Convert.ToDouble(item[8].Replace("\"", ""));
                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = temp_altkonto;
                        buchung.KONTO = temp_konto;
                        buchung.UKONTO_KONTO = temp_ukonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkzSoll;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The credit total is booked the same way with its sign reversed, so both
                    // totals together reproduce the year's movement.
                    saldo.JvkZHaben = Convert.ToDouble(item[9].Replace("\"", ""));
                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = temp_altkonto;
                        buchung.KONTO = temp_konto;
                        buchung.UKONTO_KONTO = temp_ukonto;

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkZHaben * -1;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // buchung here may already be one of the postings built for this row; the row
                    // counter still identifies the trial balance line.
                    var test_nummer = buchung.ErrorResult(ex, i);
                    if (test_nummer.ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            temp_list.Clear();
        }

        /// <summary>
        /// Imports the trial balance as balances with the same columns as Buchungen_Saldenliste,
        /// each dated to fiscal year end with posting area 0 and the clearing account as contra,
        /// then sorts the list by account number.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren,
                Kontenrahmen kontenrahmen_Alt,
                ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> temp_list = new List<string[]>();
            temp_list = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int i = 0;
            foreach (var item in temp_list.Skip(1))
            {
                Saldo saldo = new Saldo();
                i = i + 1;
                try
                {
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BuKr = 0;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // Rows with an empty account are skipped before any value is read.
                    if (string.IsNullOrEmpty(item[0].Replace("\"", "")))
                    {
                        continue;
                    }

                    saldo.AltKonto = item[0].Replace("\"", "");

                    double z;
                    // Only numeric accounts are mapped: leading zeros dropped, general ledger
                    // mapping applied, any ".subaccount" suffix removed, then
                    // NEU_KontoNummernErweiternKonto adjusts the number. A non-numeric account is
                    // stored without KONTO being set here.
                    if (double.TryParse(saldo.AltKonto, out z))
                    {
                        saldo.AltKonto = z.ToString();
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);

                        var temp_splitsaldo = saldo.KONTO.Split('.');
                        if (temp_splitsaldo.Length > 1)
                        {
                            saldo.KONTO = temp_splitsaldo[0];
                        }

                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }

                    saldo.BEZEICHNUNG = item[1].Replace("\"", "");
                    saldo.VorzeichenEB = item[3].Replace("\"", "");

                    if (saldo.VorzeichenEB.ToLower() == "s")
                    {
                        saldo.EbSoll = Convert.ToDouble(item[2].Replace("\"", ""));
                    }
                    else if (saldo.VorzeichenEB.ToLower() == "h")
                    {
                        saldo.EbHaben = Convert.ToDouble(item[2].Replace("\"", ""));
                    }

                    // Worked example: opening 100 on side "s", debit total 50, credit total 30
                    // gives EbSaldo 100, JahrBewegung 20 and EndSaldo 120.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    saldo.JvkzSoll = Convert.ToDouble(item[8].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(item[9].Replace("\"", ""));

                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // SaldoLetzterMonat receives both year totals together with faktoren to fill
                    // the last-month figures on the balance.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);


                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                }
                catch (Exception ex)
                {
                    // As elsewhere, "OK" skips the row and any other answer stops reading; the
                    // sort below is then skipped as well.
                    var test_nummer = saldo.ErrorResult(ex, i);
                    if (test_nummer.ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            temp_list.Clear();

            // Sorting converts every KONTO to Int64 and is not wrapped in a try, so its exceptions
            // reach the caller.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion
    }
}
