/*
 * Converts a set of semicolon-separated CSV exports into the converter's company record, master
 * data, balances and postings. CanConvert checks that the three required files are present.
 * MandantenstammAusWirtschaftsjahr builds one company record from the company and fiscal-year
 * files, then derives standard accounts from the ledger chart and account-number lengths from the
 * customer and supplier files. DatenEinlesen finds the files under faktoren.Path_Import and reads
 * ledger accounts, customers and suppliers first, then either single postings or postings built
 * from the balance list, and finally the balance list. The master-data readers fill the shared
 * Dict_Beschriftungen, which the balance reader uses for labels, so that order must be kept.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using static TelroVo.Toolbox.Common.Parameter.Faktoren;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. Most members are fixed flags read by the caller, and all
    /// parsing relies on fixed column positions in each CSV file.
    /// </summary>
    class Powerbird : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed identifier string returned to the caller; nothing else in this class reads it.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        /// <summary>
        /// Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung can be set by the
        /// caller. The expression-bodied flags that follow always return the same value.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Each import area has an _Enabled and a _Checked pair. Postings, customers,
        /// Finanzbuchhaltung, suppliers, ledger accounts and balance lists are enabled and checked.
        /// The company record is checked but not enabled, and open items and fixed assets are
        /// neither.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;

        public bool chk_Anlagenbuchhaltung_Checked => false;

        public bool chk_Buchungen_Enabled => true;

        public bool chk_Buchungen_Checked => true;

        public bool chk_Debitoren_Enabled => true;

        public bool chk_Debitoren_Checked => true;

        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;

        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;

        public bool chk_Mandant_Enabled => false;

        public bool chk_Mandant_Checked => true;

        public bool chk_OpListen_Enabled => false;

        public bool chk_OpListen_Checked => false;

        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        public bool chk_SaldenListen_Enabled => true;

        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;

        public bool skipKonten_Standard => true;

        /// <summary>
        /// Prefix replacing and prepending are switched off, and both prefix values are always 0.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// Windows code page 1252. Every ReadAllLines and PrepareData call in this class passes
        /// this encoding, so changing it changes how umlauts in names and labels, and in the label
        /// searches below, are decoded.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// The class does not override ToString, so this yields the full type name including its
        /// namespace. Callers split it at '.' and keep the last segment, the bare class name, as
        /// the provider name.
        /// </summary>
        public string NameDerKlasse { get => this.ToString(); }

        /// <summary>
        /// Decides whether this provider can handle the given file list. It returns true only when
        /// all three required files occur in the list.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool can_convert = false;
            string elosk = "elosk.csv";
            string elopj = "elopj.csv";

            string elfda = "elfda.csv";

            bool elosk_ok = false;
            bool elopj_ok = false;
            bool elfda_ok = false;
            // Only the file name is compared, lowercased against the lowercase constants. The
            // files may therefore sit in any folder and in any letter case. An empty list leaves
            // all three flags false.
            foreach (string file in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(file);
                if (fi.Name.ToLower().Equals(elfda))
                { elfda_ok = true; }
                if (fi.Name.ToLower().Equals(elopj))
                { elopj_ok = true; }
                if (fi.Name.ToLower().Equals(elosk))
                { elosk_ok = true; }
            }
            // Extra files are ignored and repeated names change nothing; only the presence of all
            // three names counts.
            can_convert = elopj_ok && elosk_ok && elfda_ok;
            return can_convert;
        }

        public List<string> EmbeddedProvider() { return new List<string>() { "Powerbird" }; }

        /// <summary>
        /// Returns true only when ProviderName equals one entry of EmbeddedProvider exactly,
        /// including letter case.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool isEmbeddedProvider = false;

            foreach (string stringprovider in EmbeddedProvider())
            {
                if (stringprovider == ProviderName)
                {
                    isEmbeddedProvider = true;
                    break;
                }
            }
            return isEmbeddedProvider;
        }

        /// <summary>
        /// Builds a single Mandantenstamm and returns it inside a list. The list stays empty when
        /// no company file was read. On a failed check it holds the record with an empty
        /// Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liste_mandantenstamm = new List<Mandantenstamm>();
            FileInfo fi;
            string filename;
            string elope_Filename = "ELOPE.CSV";
            List<string> contentLines = new List<string>();
            List<string> contentLines_elope = new List<string>();

            Mandantenstamm m_stamm = new Mandantenstamm();

            // For manual detection, FremdanbieterCheckManuell fills m_stamm.Result. For any other
            // ErkennungArt the check is bypassed and Result is set to true.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, m_stamm);
            }
            else { m_stamm.Result = true; }
            // If the check failed and ErrorResult answers "OK", the record is returned with an
            // empty Mandantennummer. Any other answer falls through to the end, which returns the
            // list without m_stamm having been added.
            if (m_stamm.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    m_stamm.Mandantennummer = string.Empty;
                    liste_mandantenstamm.Add(m_stamm);
                    return liste_mandantenstamm;
                }
            }
            else
            {
                List<string> directories = new List<string>();

                // The company file elfda.csv is searched in all subfolders. When it is found in
                // more than one folder, Error_AnzahlJahre_Result is called with that count and the
                // bare class name, and the record is returned marked as failed.
                directories = Directory.EnumerateFiles(PathZeitraum, "elfda.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (directories.Count > 1)
                {
                    m_stamm.Error_AnzahlJahre_Result(directories.Count, NameDerKlasse.Split('.').Last()).ToString();
                    directories.Clear();
                    m_stamm.Mandantennummer = string.Empty;
                    m_stamm.Result = false;
                    liste_mandantenstamm.Add(m_stamm);
                    return liste_mandantenstamm;
                }
                try
                {
                    // If no company file exists, this loop body never runs and no record is added.
                    // The account and length analysis below still runs on m_stamm.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "ELFDA.csv", SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(file);
                        string name = fi.Name.ToLower();
                        filename = fi.FullName;
                        string directory = get_Foldername_from_Path(fi.Directory.ToString());
                        try
                        {
                            contentLines = File.ReadAllLines(filename, encoding).ToList();
                            // ELOPE.CSV must sit in the same folder as the company file. Its first
                            // line supplies the year (column 1), the fiscal-year start (column 2)
                            // and the fiscal-year end (column 3).
                            contentLines_elope = File.ReadAllLines(Path.Combine(fi.DirectoryName.ToString(), elope_Filename), encoding).ToList();

                            // Each line of the company file overwrites the fields of the same
                            // m_stamm, with quotes stripped. Column 1 gives both name and short
                            // name. Columns 3 to 8 give street, country, postal code, city, phone
                            // and fax. Column 12 is the VAT id, 17 the company number and 18 the
                            // tax number.
                            for (int i = 0; i <= contentLines.Count - 1; i++)
                            {
                                string[] sava = contentLines[i].Split(';');
                                m_stamm.Name1 = sava[1].Replace("\"", "");
                                m_stamm.Kurzbezeichnung = sava[1].Replace("\"", "");

                                m_stamm.Jahr = contentLines_elope[0].Split(';').ElementAt(1);
                                m_stamm.WjBeginn = contentLines_elope[0].Split(';').ElementAt(2);
                                // Start and end are cut by position and must look like dd.MM.yyyy.
                                // Characters 0-1 are the day, 3-4 the month and 6-9 the year. A
                                // shorter value throws and ends up in the message box of the inner
                                // catch.
                                m_stamm.WjBeginnTag = m_stamm.WjBeginn.Substring(0, 2);
                                m_stamm.WjBeginnMonat = m_stamm.WjBeginn.Substring(3, 2);
                                m_stamm.WjBeginnJahr = m_stamm.WjBeginn.Substring(6, 4);

                                m_stamm.WjEnde = contentLines_elope[0].Split(';').ElementAt(3);
                                m_stamm.WjEndeTag = m_stamm.WjEnde.Substring(0, 2);
                                m_stamm.WjEndeMonat = m_stamm.WjEnde.Substring(3, 2);
                                m_stamm.WjEndeJahr = m_stamm.WjEnde.Substring(6, 4);

                                m_stamm.Strasse = sava[3].Replace("\"", "");
                                m_stamm.EuLand = sava[4].Replace("\"", "");
                                m_stamm.Plz = sava[5].Replace("\"", "");
                                m_stamm.Ort = sava[6].Replace("\"", "");
                                m_stamm.Telefon1 = sava[7].Replace("\"", "");
                                m_stamm.Fax = sava[8].Replace("\"", "");
                                m_stamm.UstID = sava[12].Replace("\"", "");
                                m_stamm.Mandantennummer = sava[17].Replace("\"", "");
                                m_stamm.SteuerNummer = sava[18].Replace("\"", "");
                                // PathOriginalFibu keeps the folder of the company file. Provider
                                // keeps the bare class name.
                                m_stamm.PathOriginalFibu = fi.DirectoryName;
                                m_stamm.Provider = NameDerKlasse.ToString().Split('.').Last();
                                if (!liste_mandantenstamm.Contains(m_stamm)) { liste_mandantenstamm.Add(m_stamm); }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A read or parse error for one company file is shown, and the loop
                            // goes on with the next file. m_stamm may then be only partly filled.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm",
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm",
                  MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                //SKR Werte ermitteln
                try
                {
                    List<string> filedirectories_elosk = new List<string>();
                    List<string> contentLines_elosk = new List<string>();
                    List<string> filedirectories_elkun = new List<string>();
                    List<string> contentLines_elkun = new List<string>();
                    List<string> filedirectories_ellif = new List<string>();
                    List<string> contentLines_ellif = new List<string>();
                    List<int> analyse_Personen_Laenge = new List<int>();
                    List<int> debitoren_Personen_Laenge = new List<int>();
                    List<int> kreditoren_Personen_Laenge = new List<int>();

                    #region Skr Parameter 
                    // The ledger chart elosk.csv is scanned for standard accounts. Column 2 holds
                    // the label and column 0 the account number. For each search, the first row
                    // whose lowercased label starts with the given text wins, and only the first
                    // file found is read.
                    filedirectories_elosk = Directory.EnumerateFiles(PathZeitraum, "elosk.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (filedirectories_elosk.Count > 0)
                    {
                        int skr_saeule_from = 2;
                        int skr_saeule_kontonummer = 0;

                        string bank = string.Empty;
                        string debitoren = string.Empty;
                        string geldtransit = string.Empty;
                        string kasse = string.Empty;
                        string ergebnis = string.Empty;
                        string eroeffnung = string.Empty;
                        string kreditoren = string.Empty;

                        contentLines_elosk = File.ReadAllLines(filedirectories_elosk[0], encoding).ToList();

                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            // Convert.ToInt64 drops leading zeros, so a number field 0001200
                            // becomes "1200". A non-numeric number in a matched row throws and
                            // ends this whole try block without a message, which also skips the
                            // length analysis below.
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                bank = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                bank = Convert.ToString(Convert.ToInt64(bank));
                                break;
                            }
                        }
                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                debitoren = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                debitoren = Convert.ToString(Convert.ToInt64(debitoren));
                                break;
                            }
                        }
                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                geldtransit = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                break;
                            }
                        }
                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kasse = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                kasse = Convert.ToString(Convert.ToInt64(kasse));
                                break;
                            }
                        }
                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            // The row starting with "edv" fills eroeffnung, and the row starting
                            // with "saldenvorträge, sachkonten" fills ergebnis. SkrParameter
                            // receives them in that order: eroeffnung before ergebnis.
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                eroeffnung = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                eroeffnung = Convert.ToString(Convert.ToInt64(eroeffnung));
                                break;
                            }
                        }
                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                ergebnis = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                ergebnis = Convert.ToString(Convert.ToInt64(ergebnis));
                                break;
                            }
                        }

                        for (int i = 0; i < contentLines_elosk.Count; i++)
                        {
                            if (contentLines_elosk[i].Split(';').ElementAt(skr_saeule_from).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                kreditoren = contentLines_elosk[i].Split(';').ElementAt(skr_saeule_kontonummer).Replace("\"", string.Empty);
                                kreditoren = Convert.ToString(Convert.ToInt64(kreditoren));
                                break;
                            }
                        }


                        // A search that matched no row leaves its variable empty, and it is passed
                        // on as an empty string.
                        m_stamm.SkrParameter(m_stamm, bank, debitoren, geldtransit, kasse, eroeffnung, ergebnis, kreditoren);
                    }
                    #endregion
                    #region Saldenliste
                    // Account-number lengths come from the first column of the customer file
                    // elkun.csv and the supplier file ellif.csv. Each value is normalised by
                    // Double.TryParse, so 0010001 becomes "10001" and counts as length 5. Each
                    // length goes into the combined list and into its own customer or supplier
                    // list.
                    filedirectories_elkun = Directory.EnumerateFiles(PathZeitraum, "elkun.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (filedirectories_elkun.Count > 0)
                    {
                        contentLines_elkun = File.ReadAllLines(filedirectories_elkun[0], encoding).ToList();

                        // Every line of the file is counted. A first field that does not parse as
                        // a number keeps its raw length.
                        for (int i = 0; i < contentLines_elkun.Count; i++)
                        {
                            string deb = contentLines_elkun[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            if (Double.TryParse(deb, out Double number))
                            { deb = number.ToString(); }

                            analyse_Personen_Laenge.Add(deb.Length);

                            debitoren_Personen_Laenge.Add(deb.Length);
                        }
                    }
                    filedirectories_ellif = Directory.EnumerateFiles(PathZeitraum, "ellif.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (filedirectories_ellif.Count > 0)
                    {
                        contentLines_ellif = File.ReadAllLines(filedirectories_ellif[0], encoding).ToList();

                        for (int i = 0; i < contentLines_ellif.Count; i++)
                        {
                            string kred = contentLines_ellif[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            if (Double.TryParse(kred, out Double number))
                            { kred = number.ToString(); }

                            analyse_Personen_Laenge.Add(kred.Length);
                            kreditoren_Personen_Laenge.Add(kred.Length);
                        }
                    }
                    // Personen_Laengen works out the person-account lengths from the three lists
                    // and may set Result to false. In that case the record is returned at once
                    // with an empty Mandantennummer.
                    m_stamm.Personen_Laengen(m_stamm, debitoren_Personen_Laenge, kreditoren_Personen_Laenge, analyse_Personen_Laenge);

                    if (m_stamm.Result == false)
                    {
                        m_stamm.Mandantennummer = string.Empty;
                        liste_mandantenstamm.Add(m_stamm);
                        return liste_mandantenstamm;
                    }
                    filedirectories_ellif.Clear(); contentLines_ellif.Clear();
                    filedirectories_elkun.Clear(); contentLines_elkun.Clear();
                    analyse_Personen_Laenge.Clear();
                    filedirectories_elosk.Clear(); contentLines_elosk.Clear();
                    #endregion
                }
                catch (Exception)
                {
                }

            }

            // Lengths filled in by the calls above are marked "ermittelt". This runs on every path
            // that reaches here, including when no company file was found.
            if (!string.IsNullOrEmpty(m_stamm.LaengeSachkonten))
            { m_stamm.Art_Laenge_Sachkonten = "ermittelt"; }
            if (!string.IsNullOrEmpty(m_stamm.LaengePersonenkonten))
            { m_stamm.Art_Laenge_Personenkonten = "ermittelt"; }

            List<string> list_provider_MS = new List<string>();
            // A dtb_mandant2.csv found anywhere under PathZeitraum is handed to
            // MandantenstammGespeichert together with m_stamm, after all other steps.
            list_provider_MS = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (list_provider_MS.Count > 0)
            { m_stamm.MandantenstammGespeichert(m_stamm, list_provider_MS); }

            return liste_mandantenstamm;
        }

        /// <summary>
        /// Returns the text after the last backslash; for example, "C:\a\b" gives "b". An empty
        /// path, a path without a backslash, or one whose only backslash is its first character
        /// gives an empty string.
        /// </summary>
        private static string get_Foldername_from_Path(string sPath)
        {
            if (sPath == "")
            {
                return "";
            }
            string sFoldername = "";
            int iLastIndex = sPath.LastIndexOf("\\");
            if (iLastIndex > 0)
            {
                sFoldername = sPath.Substring(iLastIndex + 1);
            }
            sFoldername.Trim();
            return sFoldername;
        }
        /// <summary>
        /// Reads the selected import areas from the CSV files under faktoren.Path_Import into
        /// thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            string filename_elosk = String.Empty;
            string filename_elkun = String.Empty;
            string filename_ellif = String.Empty;
            string filename_elopj = String.Empty;
            string filename_eljkt = String.Empty;

            // All CSV files below Path_Import are scanned recursively and matched by lowercased
            // name. A file is remembered only when its checkbox in faktoren is set. When the same
            // name occurs in several folders, the last one enumerated wins.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                string name = fi.Name.ToLower();
                if (name.Equals("elosk.csv")) //Stammsachkontentabelle
                { if (faktoren.Chk_Sachkonten == true) { filename_elosk = fi.FullName; } }
                else
                {
                    if (name.Equals("elkun.csv"))//Kundenstamm
                    { if (faktoren.Chk_Debitoren == true) { filename_elkun = fi.FullName; } }
                    else
                    {
                        if (name.Equals("ellif.csv"))//Stammlieferantentabelle
                        { if (faktoren.Chk_Kreditoren == true) { filename_ellif = fi.FullName; } }
                        else
                        {
                            // eljkt.csv is taken only when Chk_Saldenlisten is set. Both the
                            // balance-list postings and the balance list itself therefore depend
                            // on that flag.
                            if (name.Equals("eljkt.csv")) //Saldenliste + Buchungen
                            { if (faktoren.Chk_Saldenlisten == true) { filename_eljkt = fi.FullName; } }
                            else
                            {
                                if (name.Equals("elopj.csv")) //Buchungsstapel
                                { if (faktoren.Chk_Buchungen == true) { filename_elopj = fi.FullName; } }
                            }
                        }
                    }
                }
            }
            // Ledger accounts, customers and suppliers are read before any postings or balances.
            // This way Dict_Beschriftungen already holds their labels when Saldenliste runs.
            if (!string.IsNullOrEmpty(filename_elosk))
            {
                Sachkonten(filename_elosk, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(filename_elkun))
            {
                Debitoren(filename_elkun, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(filename_ellif))
            {
                Kreditoren(filename_ellif, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Aufbereitung_Buchungssatz 0 reads single postings from elopj.csv. A value of 1
            // builds postings from the balance list in eljkt.csv. Any other value reads no
            // postings at all.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(filename_elopj))
                {
                    Buchungen(filename_elopj, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            { if (!string.IsNullOrEmpty(filename_eljkt)) { Buchungen_Saldenliste(filename_eljkt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); } }

            // The balance list is read whenever eljkt.csv was selected, in either posting mode.
            if (!string.IsNullOrEmpty(filename_eljkt))
            {
                Saldenliste(filename_eljkt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Maps a new account number to its short label. The first label stored for a number wins.
        /// Being an instance field, the dictionary keeps its entries across repeated DatenEinlesen
        /// calls on the same object.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Reads customers from elkun.csv into ListeStammDebitoren and finally sorts that list by
        /// numeric account number.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row arrives as a string array split at semicolons with its quotes still
            // present, which is why every field access strips them.
            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Personenkonto Debitoren = new Personenkonto();
                try
                {
                    Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The old number is normalised through Double.TryParse, so "00100" becomes
                    // "100", before Konverter_Konto_Personenkonten maps it to the new chart.
                    Debitoren.AltKonto = data[0].Replace("\"", "");
                    if (Double.TryParse(Debitoren.AltKonto, out double number))
                    {
                        Debitoren.AltKonto = number.ToString();
                    }
                    Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);

                    // A mapped number that is not numeric is marked Abgelehnt and put on the
                    // person-account hint list when no chart change is active. With KrWechselAktiv
                    // set, the row is dropped without a hint.
                    if (!Double.TryParse(Debitoren.KONTO, out double result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }
                    // A multiplier above 1 widens the number; for example, 10001 times 10 gives
                    // 100010. A multiplier of 1 or less leaves the number unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    { Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // The result must lie within Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren.
                    // Outside that range, confirming the Error_Multiplizieren dialog lists the row
                    // as a hint and moves on. Any other answer leaves the method at once and skips
                    // the final sort.
                    if (Convert.ToInt64(Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren); continue; }
                        else
                        { return; }
                    }


                    // Column 2 fills both short name and name. Columns 3 and 4 give the extra name
                    // lines, 5 the street, 6 the country, 7 the postal code and 8 the city.
                    Debitoren.KURZBEZ = data[2].Replace("\"", "");
                    Debitoren.BEZEICHNUNG = data[2].Replace("\"", "");
                    Debitoren.BEZEICHNUNG2 = data[3].Replace("\"", "");
                    Debitoren.BEZEICHNUNG3 = data[4].Replace("\"", "");
                    Debitoren.STRASSE = data[5].Replace("\"", "");
                    Debitoren.LAND = data[6].Replace("\"", "");
                    // Only a two-letter country gets an ISO code. "DE" is shortened to "D" in LAND
                    // while LandIsoCode keeps "DE". Longer country values go into LAND unchanged.
                    if (data[6].Replace("\"", "").Length == 2)
                    {
                        Debitoren.LAND = Debitoren.LAND.Replace("DE", "D");
                        Debitoren.LandIsoCode = data[6].Replace("\"", "");
                    }

                    Debitoren.PLZ = data[7].Replace("\"", "");
                    Debitoren.ORT = data[8].Replace("\"", "");
                    Debitoren.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitoren); ;

                    // The label is recorded once per new account number so that Saldenliste can
                    // attach it to the balances later.
                    if (!Dict_Beschriftungen.ContainsKey(Debitoren.KONTO))
                    { Dict_Beschriftungen.Add(Debitoren.KONTO, Debitoren.KURZBEZ); }

                }
                catch (Exception ex)
                {
                    // Any exception in a row, such as a missing column, opens the ErrorResult
                    // dialog. OK skips the row; any other answer stops reading and skips the sort.
                    if (Debitoren.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();
            // Every stored entry already passed Convert.ToInt64 in the range check, so the numeric
            // sort key parses for each of them.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
        }
        /// <summary>
        /// Reads suppliers from ellif.csv in the same steps as Debitoren. It checks against the
        /// supplier range, sets TypKonto "K" and writes to ListeStammKreditoren.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Personenkonto Kreditoren = new Personenkonto();
                try
                {
                    Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Kreditoren.AltKonto = data[0].Replace("\"", "");
                    if (Double.TryParse(Kreditoren.AltKonto, out double number))
                    {
                        Kreditoren.AltKonto = number.ToString();
                    }
                    Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    if (!Double.TryParse(Kreditoren.KONTO, out double result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    { Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // Supplier numbers are bounded by Neu_Skr_Von_Kreditoren and
                    // Neu_Skr_Bis_Kreditoren. Rows outside that range take the same dialog path as
                    // customers.
                    if (Convert.ToInt64(Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                        Convert.ToInt64(Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (Kreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditoren); continue; }
                        else
                        { return; }
                    }

                    // Uses the same column layout as the customer file: 2 for the name, 3 and 4
                    // for the extra lines, then street, country, postal code and city.
                    Kreditoren.KURZBEZ = data[2].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG = data[2].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG2 = data[3].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG3 = data[4].Replace("\"", "");
                    Kreditoren.STRASSE = data[5].Replace("\"", "");
                    Kreditoren.LAND = data[6].Replace("\"", "");
                    if (data[6].Replace("\"", "").Length == 2)
                    {
                        Kreditoren.LAND = Kreditoren.LAND.Replace("DE", "D");
                        Kreditoren.LandIsoCode = data[6].Replace("\"", "");
                    }

                    Kreditoren.PLZ = data[7].Replace("\"", "");
                    Kreditoren.ORT = data[8].Replace("\"", "");
                    Kreditoren.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Kreditoren);

                    if (!Dict_Beschriftungen.ContainsKey(Kreditoren.KONTO))
                    { Dict_Beschriftungen.Add(Kreditoren.KONTO, Kreditoren.KURZBEZ); }
                }
                catch (Exception ex)
                {
                    if (Kreditoren.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO)).ToList();
        }


        /// <summary>
        /// Reads ledger accounts from elosk.csv into ListeStammSachkonten, and split-off
        /// sub-accounts into ListeStammUnterkonten. Unlike person accounts, there is no multiplier
        /// and no lower bound.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Sachkonto Sachkonten = new Sachkonto();
                Unterkonto Einzelkonto = new Unterkonto();
                try
                {
                    Sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Sachkonten.AltKonto = data[0].Replace("\"", "");
                    if (Double.TryParse(Sachkonten.AltKonto, out double number))
                    {
                        Sachkonten.AltKonto = number.ToString();
                    }
                    Sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonten.AltKonto, faktoren.KrWechselAktiv);

                    // A non-numeric mapped number is handled as for person accounts, but it goes
                    // to the ledger-account hint list.
                    if (!Double.TryParse(Sachkonten.KONTO, out double result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Sachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }

                    Sachkonten.KURZBEZ = data[2].Replace("\"", "");
                    Sachkonten.BEZEICHNUNG = data[2].Replace("\"", "");

                    // A mapped number containing a dot is split into main account and sub-account;
                    // for example, "1200.1" gives KONTO "1200" and sub-account "1". The
                    // sub-account is built with the label, and the main account's labels are then
                    // cleared.
                    var sachkonto_unterkonto = Sachkonten.KONTO.Split('.');
                    if (sachkonto_unterkonto.Length > 1)
                    {
                        Sachkonten.KONTO = sachkonto_unterkonto[0];
                        Einzelkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sachkonto_unterkonto[1], Sachkonten.BEZEICHNUNG, sachkonto_unterkonto[0]);
                        Sachkonten.KURZBEZ = ""; Sachkonten.BEZEICHNUNG = "";
                    }
                    // Sachkonto_Nummern_Erweitern runs only for a numeric KONTO. Afterwards, any
                    // number above Neu_Skr_Bis_Sachkonten is dropped without a hint, and a
                    // non-numeric one throws into the error dialog.
                    if (Double.TryParse(Sachkonten.KONTO, out double result2))
                    { Sachkonten.Sachkonto_Nummern_Erweitern(Sachkonten, faktoren); }

                    if (Convert.ToInt64(Sachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    { continue; }

                    Sachkonten.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonten);

                    // The Unterkonto is stored only when its SATZARTUKTO reads "UK".
                    if (Einzelkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Einzelkonto);
                    }

                    // For a split account, the dictionary key is the main number and the label
                    // stored is the now empty KURZBEZ.
                    if (!Dict_Beschriftungen.ContainsKey(Sachkonten.KONTO))
                    { Dict_Beschriftungen.Add(Sachkonten.KONTO, Sachkonten.KURZBEZ); }
                }
                catch (Exception ex)
                {
                    if (Sachkonten.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO)).ToList();

            var list_distinct = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            // A failure while sorting the sub-accounts is only shown in a message box; the ledger
            // accounts are already sorted at this point.
            try
            { thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO)).ToList(); }
            catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten"); }
        }
        /// <summary>
        /// Reads single postings from elopj.csv and collects them locally. The whole list goes to
        /// Buchungen_Einzeln_BSL4 only after the loop, so stopping in the error dialog passes on
        /// none of the file's postings.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> ListeBuchung = new List<Buchung>();

            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Buchung einzelbuchung = new Buchung();
                Unterkonto einzelkonto = new Unterkonto();
                try
                {
                    einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 6 is the posting number, reused as BELEGNR2 and later as SortNumber.
                    // Column 8 is the account.
                    einzelbuchung.Buchungssatznummer = data[6].Replace("\"", "");
                    einzelbuchung.BELEGNR2 = einzelbuchung.Buchungssatznummer;
                    einzelbuchung.AltKonto = data[8].Replace("\"", "");
                    if (Double.TryParse(einzelbuchung.AltKonto, out double number))
                    { einzelbuchung.AltKonto = number.ToString(); }
                    // SkipKonto_Check gets the number without leading zeros when it is numeric,
                    // otherwise the raw text. A skipped account drops the whole row.
                    Boolean skipDnl = false;
                    if (Double.TryParse(einzelbuchung.AltKonto, out double number2))
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(einzelbuchung.AltKonto).ToString()); }
                    else
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(einzelbuchung.AltKonto); }
                    if (skipDnl == true) { continue; }
                    // Ermitteln_Konto resolves the new account and may set Abgelehnt. A rejected
                    // row goes to the posting hint list instead of the result.
                    einzelbuchung.KONTO = einzelbuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, einzelkonto).ToString();
                    if (einzelbuchung.Abgelehnt == true)
                    { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(einzelbuchung); continue; }

                    if (string.IsNullOrEmpty(data[12].Replace("\"", ""))) { einzelbuchung.BetragSoll = 0.00; }
                    else { einzelbuchung.BetragSoll = Convert.ToDouble(data[12].Replace("\"", "")); }

                    if (string.IsNullOrEmpty(data[14].Replace("\"", ""))) { einzelbuchung.BetragHaben = 0.00; }
                    else { einzelbuchung.BetragHaben = Convert.ToDouble(data[14].Replace("\"", "")); }
                    if (string.IsNullOrEmpty(data[18].Replace("\"", ""))) { einzelbuchung.BetragSaldovortrag = 0.00; }
                    else { einzelbuchung.BetragSaldovortrag = Convert.ToDouble(data[18].Replace("\"", "")); }

                    // The first non-zero of debit, negated credit and carried-forward amount
                    // becomes BETRAG; for example, an empty debit and a credit of 50 give -50. A
                    // row where all three are zero is skipped.
                    if (einzelbuchung.BetragSoll != 0.00) { einzelbuchung.BETRAG = einzelbuchung.BetragSoll; }
                    else if (einzelbuchung.BetragHaben != 0.00) { einzelbuchung.BETRAG = einzelbuchung.BetragHaben * -1; }
                    else { einzelbuchung.BETRAG = einzelbuchung.BetragSaldovortrag; }

                    if (einzelbuchung.BETRAG == 0.00)
                    { continue; }
                    einzelbuchung.BELEGNR = data[4].Replace("\"", "");
                    einzelbuchung.AltGegenkonto = data[10].Replace("\"", "");
                    // A counter account of "0" is replaced by Neu_Skr_VerrechnungsKonto.
                    // Normalising, the skip check and Ermitteln_Gegenkonto then apply to that
                    // number.
                    if (einzelbuchung.AltGegenkonto == "0") { einzelbuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }
                    if (Double.TryParse(einzelbuchung.AltGegenkonto, out double number3))
                    { einzelbuchung.AltGegenkonto = number3.ToString(); }
                    skipDnl = false;
                    if (Double.TryParse(einzelbuchung.AltGegenkonto, out double number4))
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(einzelbuchung.AltGegenkonto).ToString()); }
                    else
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(einzelbuchung.AltGegenkonto); }
                    if (skipDnl == true) { continue; }
                    einzelbuchung.GEGENKONTO = einzelbuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, einzelkonto).ToString();
                    if (einzelbuchung.Abgelehnt == true)
                    { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(einzelbuchung); continue; }

                    // Column 5 must be a date that Convert.ToDateTime accepts. It is checked by
                    // BelegdatumsPruefung_mit_BuchungsdatumTag and also becomes the posting date.
                    // The calendar month and year of that date fill WjMonat and the KaldenderJahr
                    // fields.
                    einzelbuchung.BELEGDATUM = data[5].Replace("\"", "");
                    einzelbuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(einzelbuchung.BELEGDATUM), faktoren);

                    einzelbuchung.BUCHUNGSDATUMTAG = einzelbuchung.BELEGDATUM;

                    einzelbuchung.WjMonat = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Month;
                    einzelbuchung.KaldenderJahrJahr = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                    einzelbuchung.KaldenderJahrMonat = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();

                    // Column 23 is the posting text with any semicolons removed. Columns 22, 21
                    // and 24 fill free fields 1, 2 and 19.
                    einzelbuchung.BUCHUNGSTEXT = data[23].Replace("\"", "").Replace(";", "");
                    einzelbuchung.BU_FREIESFELD1 = data[22].Replace("\"", "");
                    einzelbuchung.BU_FREIESFELD2 = data[21].Replace("\"", "");
                    einzelbuchung.BU_FREIESFELD19 = data[24].Replace("\"", "");

                    // Both type lookups need numeric old numbers. A text account number throws
                    // here and goes to the error dialog.
                    einzelbuchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(einzelbuchung.AltKonto), faktoren);
                    einzelbuchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(einzelbuchung.AltGegenkonto), faktoren);

                    // If either side is one of Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred,
                    // BUCHUNGSSL becomes "7" and BETRAG is copied into BetragSaldovortrag. All
                    // other postings get "4".
                    if (Convert.ToInt64(einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                        Convert.ToInt64(einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        einzelbuchung.BUCHUNGSSL = "7";
                        einzelbuchung.BetragSaldovortrag = einzelbuchung.BETRAG;
                    }
                    else
                    if (Convert.ToInt64(einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                        Convert.ToInt64(einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        einzelbuchung.BUCHUNGSSL = "7";
                        einzelbuchung.BetragSaldovortrag = einzelbuchung.BETRAG;
                    }
                    else
                    if (Convert.ToInt64(einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                      Convert.ToInt64(einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        einzelbuchung.BUCHUNGSSL = "7";
                        einzelbuchung.BetragSaldovortrag = einzelbuchung.BETRAG;
                    }
                    else
                    {
                        einzelbuchung.BUCHUNGSSL = "4";
                    }
                    einzelbuchung.SortNumber = einzelbuchung.Buchungssatznummer;
                    ListeBuchung.Add(einzelbuchung);
                }
                catch (Exception ex)
                {
                    if (einzelbuchung.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();

            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(ListeBuchung, faktoren);
        }

        /// <summary>
        /// Turns each balance-list row of eljkt.csv into up to three postings, added straight to
        /// ListeBuchung: one for a non-zero opening balance, one for the debit movement and one for
        /// the credit movement.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Saldo saldoliste = new Saldo();
                Buchung einzelbuchung = new Buchung();
                Unterkonto einzelkonto = new Unterkonto();
                // BuchungsKreis stays 0 for every posting generated here.
                int BuchungsKreis = 0;
                string vor_KONTO = string.Empty;
                string vor_UKONTO = string.Empty;
                string vor_UKONTO_KONTO = string.Empty;


                try
                {
                    // Column 3 is the account. An empty value is replaced by the clearing account
                    // Neu_Skr_VerrechnungsKonto; otherwise leading zeros are dropped.
                    einzelbuchung.AltKonto = data[3].Replace("\"", "");
                    if (einzelbuchung.AltKonto == string.Empty)
                    { einzelbuchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }
                    else
                    { if (Double.TryParse(einzelbuchung.AltKonto, out double number)) { einzelbuchung.AltKonto = number.ToString(); } }
                    var skipDnl = false;
                    if (Double.TryParse(einzelbuchung.AltKonto, out double number2))
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(einzelbuchung.AltKonto).ToString()); }
                    else
                    { skipDnl = kontenrahmen_Alt.SkipKonto_Check(einzelbuchung.AltKonto); }
                    if (skipDnl == true) { continue; }
                    einzelbuchung.KONTO = einzelbuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, einzelkonto).ToString();
                    if (einzelbuchung.Abgelehnt == true)
                    { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(einzelbuchung); continue; }
                    // The resolved numbers are kept in the vor_ variables because einzelbuchung is
                    // replaced by a fresh Buchung for every generated posting.
                    vor_KONTO = einzelbuchung.AltKonto;
                    vor_UKONTO = einzelbuchung.KONTO;
                    vor_UKONTO_KONTO = einzelbuchung.UKONTO_KONTO;

                    // Rows whose new account is itself one of the three Sv accounts produce no
                    // postings.
                    if (einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                  || einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                  || einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) { continue; }

                    // Column 6 is the opening balance. A negative value goes to EbHaben as a
                    // positive amount, so -200 gives EbHaben 200. BETRAG below keeps the sign of
                    // the original value.
                    saldoliste.EbSaldo = Convert.ToDouble(data[6].Replace("\"", ""));
                    if (saldoliste.EbSaldo < 0) { saldoliste.EbHaben = saldoliste.EbSaldo * -1; }
                    else { saldoliste.EbSoll = saldoliste.EbSaldo; }

                    if (saldoliste.EbSaldo != 0.00)
                    {
                        einzelbuchung = new Buchung(); einzelkonto = new Unterkonto();

                        einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        einzelbuchung.BUCHUNGSKREIS = BuchungsKreis;
                        einzelbuchung.BUCHUNGSSL = "7";
                        einzelbuchung.AltKonto = vor_KONTO;
                        einzelbuchung.KONTO = vor_UKONTO;
                        einzelbuchung.UKONTO_KONTO = vor_UKONTO_KONTO;
                        // The counter account is chosen from the old number. If it stays within
                        // the ledger range after Multiplikator_Sachkonten, it is Neu_Skr_Sv_Sach.
                        // If it falls in the customer range after Multiplikator_Personenkonten, it
                        // is Neu_Skr_Sv_Deb. Otherwise it is Neu_Skr_Sv_Kred. A non-numeric old
                        // number throws here.
                        if (Convert.ToInt64(einzelbuchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten) { einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }
                        else if (Convert.ToInt64(einzelbuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                          Convert.ToInt64(einzelbuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren) { einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); }
                        else { einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); }
                        einzelbuchung.BETRAG = saldoliste.EbSaldo;
                        // The opening posting is dated in fiscal month 1 as given by
                        // BuchungsMonat. Its document number is account and month joined, for
                        // example "1200_1".
                        einzelbuchung.WjMonat = 1;
                        einzelbuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(einzelbuchung.WjMonat)).ToShortDateString();
                        einzelbuchung.KaldenderJahrMonat = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        einzelbuchung.KaldenderJahrJahr = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        einzelbuchung.BELEGDATUM = einzelbuchung.BUCHUNGSDATUMTAG;
                        einzelbuchung.BELEGNR = einzelbuchung.KONTO + "_" + einzelbuchung.WjMonat.ToString();
                        einzelbuchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(einzelbuchung);
                    }
                    // Column 8 is the year's debit movement. It is posted as a positive amount
                    // with BUCHUNGSSL "4" against the clearing account, in the month returned by
                    // Saldo_LetzterMonat_WjMonat.
                    saldoliste.JvkzSoll = Convert.ToDouble(data[8].Replace("\"", ""));
                    if (saldoliste.JvkzSoll != 0.00)
                    {
                        einzelbuchung = new Buchung(); einzelkonto = new Unterkonto();

                        einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        einzelbuchung.BUCHUNGSKREIS = BuchungsKreis;
                        einzelbuchung.BUCHUNGSSL = "4";
                        einzelbuchung.AltKonto = vor_KONTO;
                        einzelbuchung.KONTO = vor_UKONTO;
                        einzelbuchung.UKONTO_KONTO = vor_UKONTO_KONTO;
                        einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        einzelbuchung.BETRAG = saldoliste.JvkzSoll;
                        einzelbuchung.WjMonat = saldoliste.Saldo_LetzterMonat_WjMonat(einzelbuchung.WjMonat, faktoren);
                        einzelbuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(einzelbuchung.WjMonat)).ToShortDateString();
                        einzelbuchung.KaldenderJahrMonat = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        einzelbuchung.KaldenderJahrJahr = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        einzelbuchung.BELEGDATUM = einzelbuchung.BUCHUNGSDATUMTAG;
                        einzelbuchung.BELEGNR = einzelbuchung.KONTO + "_" + einzelbuchung.WjMonat.ToString();
                        einzelbuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(einzelbuchung);
                    }

                    // Column 9 is the year's credit movement. It is posted negated, so 80 gives
                    // -80, and is otherwise built like the debit posting.
                    saldoliste.JvkZHaben = Convert.ToDouble(data[9].Replace("\"", ""));
                    if (saldoliste.JvkZHaben != 0.00)
                    {
                        einzelbuchung = new Buchung(); einzelkonto = new Unterkonto();

                        einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        einzelbuchung.BUCHUNGSKREIS = BuchungsKreis;
                        einzelbuchung.BUCHUNGSSL = "4";
                        einzelbuchung.AltKonto = vor_KONTO;
                        einzelbuchung.KONTO = vor_UKONTO;
                        einzelbuchung.UKONTO_KONTO = vor_UKONTO_KONTO;
                        einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        einzelbuchung.BETRAG = saldoliste.JvkZHaben * -1;
                        einzelbuchung.WjMonat = saldoliste.Saldo_LetzterMonat_WjMonat(einzelbuchung.WjMonat, faktoren);
                        einzelbuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(einzelbuchung.WjMonat)).ToShortDateString();
                        einzelbuchung.KaldenderJahrMonat = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        einzelbuchung.KaldenderJahrJahr = DateTime.Parse(einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        einzelbuchung.BELEGDATUM = einzelbuchung.BUCHUNGSDATUMTAG;
                        einzelbuchung.BELEGNR = einzelbuchung.KONTO + "_" + einzelbuchung.WjMonat.ToString();
                        einzelbuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(einzelbuchung);
                    }
                }
                catch (Exception ex)
                {
                    // An error in a later step leaves the postings already added for this row in
                    // ListeBuchung.
                    if (einzelbuchung.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();
        }
        /// <summary>
        /// Reads the balance list eljkt.csv into separate ledger, customer and supplier balance
        /// lists, each sorted by numeric account at the end.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ImportData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int count = 0;
            foreach (string[] data in ImportData)
            {
                count++;
                Saldo saldoliste = new Saldo();
                try
                {
                    // Every balance is dated at fiscal-year end and set against the clearing
                    // account.
                    saldoliste.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldoliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldoliste.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldoliste.AltKonto = data[3].Replace("\"", "");
                    // Column 3 must be an integer, and leading zeros are dropped. Text makes the
                    // row fail into the error dialog.
                    saldoliste.AltKonto = Convert.ToInt64(saldoliste.AltKonto).ToString();
                    // Column 2 gives the type: "K" becomes customer "D", "L" becomes supplier "K",
                    // and other values are kept. Only "S", "D" and "K" are stored below; rows of
                    // any other type are dropped.
                    saldoliste.TypKonto = data[2].Replace("\"", "");
                    if (saldoliste.TypKonto == "K") { saldoliste.TypKonto = "D"; }
                    else if (saldoliste.TypKonto == "L") { saldoliste.TypKonto = "K"; }

                    saldoliste.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldoliste.AltKonto, faktoren.KrWechselAktiv);
                    // Only the main part of a dotted number is kept, so sub-account balances are
                    // filed under their main account.
                    var sachkonto_unterkonto = saldoliste.KONTO.Split('.');
                    if (sachkonto_unterkonto.Length > 1) { saldoliste.KONTO = sachkonto_unterkonto[0]; }

                    saldoliste.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldoliste.KONTO), saldoliste.AltKonto, faktoren);

                    saldoliste.EbSaldo = Convert.ToDouble(data[6].Replace("\"", ""));
                    if (saldoliste.EbSaldo < 0) { saldoliste.EbHaben = saldoliste.EbSaldo * -1; }
                    else { saldoliste.EbSoll = saldoliste.EbSaldo; }
                    saldoliste.JvkzSoll = Convert.ToDouble(data[8].Replace("\"", ""));
                    saldoliste.JvkZHaben = Convert.ToDouble(data[9].Replace("\"", ""));

                    // SaldoLetzterMonat receives the same debit and credit movements from columns
                    // 8 and 9.
                    saldoliste.SaldoLetzterMonat(Convert.ToDouble(data[8].Replace("\"", "")), Convert.ToDouble(data[9].Replace("\"", "")), faktoren);

                    // The year's movement is debit minus credit, and the end balance adds it to
                    // the opening balance; both are rounded to two places. For example, an opening
                    // balance of -50 with debit 300 and credit 120 gives a movement of 180 and an
                    // end balance of 130.
                    saldoliste.JahrBewegung = Math.Round((saldoliste.JvkzSoll - saldoliste.JvkZHaben), 2);
                    saldoliste.EndSaldo = Math.Round((saldoliste.EbSaldo + saldoliste.JahrBewegung), 2);
                    // The label is taken from Dict_Beschriftungen when one of the master-data
                    // readers stored one for this account number.
                    if (Dict_Beschriftungen.ContainsKey(saldoliste.KONTO))
                    { saldoliste.BEZEICHNUNG = Dict_Beschriftungen[saldoliste.KONTO]; }

                    if (saldoliste.TypKonto == "S") { thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldoliste); }
                    else if (saldoliste.TypKonto == "D") { thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldoliste); }
                    else if (saldoliste.TypKonto == "K") { thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldoliste); }
                }
                catch (Exception ex)
                {
                    if (saldoliste.ErrorResult(ex, count).ToString() != "OK") { return; }
                    else { continue; }
                }
            }
            ImportData.Clear();
            // Each list is re-sorted by numeric account. Every stored KONTO already passed
            // Convert.ToInt64 in NEU_KontoNummernErweiternKonto's argument, so the sort key parses
            // for each entry.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
