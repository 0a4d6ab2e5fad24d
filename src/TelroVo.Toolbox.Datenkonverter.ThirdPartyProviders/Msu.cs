/*
 * Recognises an export set by its file names, builds one client master record from the client,
 * chart-of-accounts, debtor, creditor and journal text files, and then imports the chart of
 * accounts and the journal into the lists of a ThirdPartyProvidersImport. All files are
 * semicolon-separated text read with the settable encoding, and double quotes are stripped from
 * every field before use. MandantenstammAusWirtschaftsjahr signals failure by returning a single
 * entry whose Mandantennummer is empty. DatenEinlesen routes the chart to Kontenplan and the
 * journal to Buchungen, which classify accounts by the number ranges held in faktoren and put
 * rejected accounts and postings into static hint lists for review.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Keeps no state apart from encoding and three settable flags; every import method reads its
    /// files afresh, so its methods do not depend on each other through fields of this class.
    /// </summary>
    public class Msu : IThirdPartyProvider
    {
        #region Konstruktoren

        /// <summary>
        /// Konstruktor
        /// </summary>
        public Msu()
        {
        }

        #endregion


        #region Instanz-Methoden / Eigenschaften

        /// <summary>
        /// Used for every File.ReadAllLines and PrepareData call in this class, so changing it
        /// affects all later reads, including the client file and the journal.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        /// <summary>
        /// Fixed label of the processing type reported for this provider; the value never changes.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling and tax-key handling are both reported as not offered for this source.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Each chk_* pair reports whether an import area can be toggled (Enabled) and whether it
        /// is selected (Checked); fixed assets, open-item lists and balance lists are off and
        /// locked, while postings, debtors, creditors, finance and general-ledger accounts are on
        /// and may be toggled.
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
        /// Client master data is reported as selected yet not toggleable, unlike the other areas
        /// that are on.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }


        public bool chk_Mandant_Checked
        {
            get { return true; }
        }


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
            get { return false; }
        }


        public bool chk_SaldenListen_Checked
        {
            get { return false; }
        }


        /// <summary>
        /// Document processing and free fields are reported as off.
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
            get { return true; }
        }


        /// <summary>
        /// Prefix handling is fully off: neither replacing nor prepending can be chosen, and both
        /// prefix values below are zero.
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

        public string NameDerKlasse
        {
            // Msu does not override ToString, so this is the full type name; callers here take the
            // part after the last dot, which is "Msu".
            get { return this.ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths together contain a file whose lowercased name
        /// contains "journal", one containing "kontenrahmen" and one containing "mandant.txt"; one
        /// file may satisfy several tests. Example: Journal2021.txt, Kontenrahmen.txt and
        /// Mandant.txt give true, while the same set without the client file gives false. Only
        /// names are inspected, not whether the files exist or what they hold.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            #region Constants

            const string KR_ENDING = "kontenrahmen";
            const string BUCH_ENDING = "journal";
            const string KR_Mandantum = "mandant.txt";

            #endregion

            #region Variablenbelegungen

            bool boolkr = false;
            bool boolbuch = false;
            bool booldatei = false;

            #endregion


            foreach (string Fremdanbieter in FremdanbieterInfos)
            {
                System.IO.FileInfo info = new System.IO.FileInfo(Fremdanbieter);

                // Contains rather than equality, so a name such as Firmenmandant.txt also
                // satisfies the client-file test.
                if (info.Name.ToLower().Contains(KR_Mandantum))
                {
                    booldatei = true;
                }

                if (info.Name.ToLower().Contains(BUCH_ENDING))
                {
                    boolbuch = true;
                }

                if (info.Name.ToLower().Contains(KR_ENDING))
                {
                    boolkr = true;
                }
            }

            return (boolbuch && boolkr && booldatei);
        }

        /// <summary>
        /// The only provider name this class answers to.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "msu" };
        }

        /// <summary>
        /// True only when ProviderName equals "msu" exactly, with ordinal, case-sensitive
        /// comparison.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds one Mandantenstamm and returns it in a one-element list. In manual mode
        /// FremdanbieterCheckManuell decides through mand.Result whether the folder is accepted;
        /// otherwise it is accepted outright. The steps then run in order: reject more than one
        /// journal, take the year from the journal name, read the client file, derive the
        /// general-ledger length from the chart, derive person-account lengths from creditor and
        /// debtor files, and finally apply saved settings from dtb_mandant2.csv. An empty
        /// Mandantennummer in the returned entry marks failure.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstamm = new List<Mandantenstamm>();
            FileInfo fileinfo;
            string filepath;
            List<string> Result = new List<string>();
            Mandantenstamm mand = new Mandantenstamm();

            // The mode string is compared exactly, so only lowercase "manuell" triggers the manual
            // check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mand);
            }
            else
            {
                mand.Result = true;
            }

            // When the manual check fails and ErrorResult answers OK, a failed entry is returned
            // at once; any other answer falls through to the saved-settings step at the end and
            // returns mand without reading any export file.
            if (!mand.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mand.Mandantennummer = string.Empty;
                    mandantenstamm.Add(mand);
                    return mandantenstamm;
                }
            }
            else
            {

                #region Journal - Anzahl

                List<string> anzahl_journal = new List<string>();
                // Journals are counted in the whole tree, subfolders included; the year below is
                // taken from the first one, so more than one journal stops the method.
                anzahl_journal = new List<string>(Directory.EnumerateFiles(PathZeitraum, "journal*.txt".ToLower(), SearchOption.AllDirectories));

                if (anzahl_journal.Count > 1)
                {
                    // Error_AnzahlJahre_Result receives the journal count and the short class
                    // name; its return value is not used, and the method then returns a failed
                    // entry.
                    mand.Error_AnzahlJahre_Result(anzahl_journal.Count, NameDerKlasse.Split('.').Last()).ToString();
                    anzahl_journal.Clear();
                    mand.Mandantennummer = string.Empty;
                    mand.Result = false;
                    mandantenstamm.Add(mand);
                    return mandantenstamm;
                }

                #endregion

                #region Mandantenstamm


                #region Jahr erschließen

                try
                {
                    // Year from the journal name: Journal2021.txt and journal2021.txt yield
                    // "2021", whereas a name whose remainder is not an
                    // integer leaves Jahr empty. Any exception, such as index 0 failing when no
                    // journal exists, is swallowed and Jahr stays as it was.
                    fileinfo = new FileInfo((new List<string>(Directory.EnumerateFiles(PathZeitraum, "journal*.txt".ToLower(), SearchOption.AllDirectories))[0]));
                    mand.Jahr = fileinfo.Name.ToLower().Replace("journal", string.Empty).Replace(".txt", string.Empty);
                    long result_jahr;
                    if (!long.TryParse(mand.Jahr, out result_jahr))
                    {
                        mand.Jahr = string.Empty;
                    }
                }
                catch (Exception)
                {
                }

                #endregion


                #region *mandant*.txt

                try
                {
                    // Reads every *mandant.txt below the path; the first line is a header and
                    // skipped, and each later line overwrites the same fields, so with several
                    // lines or files the last one read wins.
                    foreach (string Path in Directory.EnumerateFiles(PathZeitraum, "*mandant.txt".ToLower(), SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(Path);
                        filepath = fileinfo.FullName;
                        try
                        {
                            Result = new List<string>(File.ReadAllLines(filepath, encoding));

                            // A line needs at least ten semicolon fields; a shorter one throws,
                            // the message appears in the inner message box and the remaining lines
                            // of that file are skipped.
                            for (int i = 1; i < Result.Count; i++)
                            {
                                string[] strValue = Result[i].Split(';');

                                #region Füllung

                                mand.Name1 = strValue[0].Replace("\"", string.Empty);
                                mand.Kurzbezeichnung = strValue[0].Replace("\"", string.Empty);
                                mand.Strasse = strValue[1].Replace("\"", string.Empty);
                                mand.Plz = strValue[2].Replace("\"", string.Empty);
                                mand.Ort = strValue[3].Replace("\"", string.Empty);
                                mand.Telefon1 = strValue[4].Replace("\"", string.Empty);
                                mand.Fax = strValue[5].Replace("\"", string.Empty);
                                mand.Email = strValue[6].Replace("\"", string.Empty);
                                mand.UstID = strValue[7].Replace("\"", string.Empty);
                                mand.Hauswaehrung = strValue[8].Replace("\"", string.Empty);
                                // Slashes are removed from the tax number, e.g. "12/345/67890"
                                // becomes "1234567890".
                                mand.SteuerNummer = strValue[9].Replace("\"", string.Empty).Replace("/", string.Empty);

                                #endregion

                                // The fiscal year is taken as the whole calendar year of the
                                // journal: for Jahr 2021 this gives 01.01.2021 to 31.12.2021.
                                // Without a year these fields are left untouched.
                                if (!string.IsNullOrEmpty(mand.Jahr))
                                {
                                    #region Wirtschaftsjahr

                                    mand.WjBeginnTag = "01";
                                    mand.WjBeginnMonat = "01";
                                    mand.WjBeginnJahr = mand.Jahr;
                                    mand.WjBeginn = mand.WjBeginnTag + "." + mand.WjBeginnMonat + "." + mand.WjBeginnJahr;

                                    mand.WjEndeTag = "31";
                                    mand.WjEndeMonat = "12";
                                    mand.WjEndeJahr = mand.Jahr;
                                    mand.WjEnde = mand.WjEndeTag + "." + mand.WjEndeMonat + "." + mand.WjEndeJahr;


                                    #endregion
                                }

                                // PathOriginalFibu is the folder of the client file, and Provider
                                // is the short class name.
                                mand.PathOriginalFibu = fileinfo.DirectoryName;
                                mand.Provider = NameDerKlasse.Split('.').Last();

                                mand.Result = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                }


                #endregion

                #region *allg*.txt


                #region Personenkonten Längen bestimmen

                // Everything up to the person-account check shares one try block, so an exception
                // in the chart scan, such as an account number that is not an integer, skips the
                // debtor and creditor length steps too; the message is shown and the method carries
                // on with the saved-settings step.
                try
                {
                    #region Kontenrahmen

                    #region Inits

                    List<string> fileAllgStammdaten = new List<string>();
                    List<string> Result_TXT_Allgstamm = new List<string>();

                    #endregion

                    // Only a file named exactly kontenrahmen.txt, in any subfolder, is used, and
                    // only the first one found.
                    fileAllgStammdaten = new List<string>(Directory.EnumerateFiles(PathZeitraum, "kontenrahmen.txt".ToLower(), SearchOption.AllDirectories));

                    if (fileAllgStammdaten.Count > 0)
                    {

                        #region Shorten

                        // In each chart line column i (1) holds the account description and column
                        // j (0) the account number.
                        int i = 1;
                        int j = 0;
                        string sacht = string.Empty;
                        string fordauslpos = string.Empty;
                        string geldtransit = string.Empty;
                        string kasse = string.Empty;
                        string edv = string.Empty;
                        string svdr = string.Empty;
                        string vbindausr = string.Empty;

                        #endregion

                        Result_TXT_Allgstamm = new List<string>(File.ReadAllLines(fileAllgStammdaten[0], encoding));

                        #region Bank

                        // Each of the seven scans takes the first chart line whose lowercased
                        // description starts with a given text, here "bank", and keeps its account
                        // number with leading zeros removed by the Int64 round trip: "0001200"
                        // becomes "1200". No match leaves the value empty; a line with fewer than
                        // two fields makes ElementAt throw and ends the whole block.
                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                sacht = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                sacht = Convert.ToString(Convert.ToInt64(sacht));
                                break;
                            }
                        }

                        #endregion

                        #region Forderungen aus ...

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                fordauslpos = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                fordauslpos = Convert.ToString(Convert.ToInt64(fordauslpos));
                                break;
                            }
                        }

                        #endregion

                        #region Geldtransit

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                geldtransit = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                break;
                            }
                        }

                        #endregion

                        #region Kasse

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kasse = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                kasse = Convert.ToString(Convert.ToInt64(kasse));
                                break;
                            }
                        }

                        #endregion

                        #region EDV

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                edv = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                edv = Convert.ToString(Convert.ToInt64(edv));
                                break;
                            }
                        }

                        #endregion

                        #region SaldenvorträgeSachliche Erfolgskonten

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            // The search text contains an umlaut, so it matches only when the file
                            // was decoded with an encoding that yields that character.
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                svdr = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                svdr = Convert.ToString(Convert.ToInt64(svdr));
                                break;
                            }
                        }

                        #endregion

                        #region Verbindlichkeiten aus ...

                        for (int k = 0; k < Result_TXT_Allgstamm.Count; k++)
                        {
                            if (Result_TXT_Allgstamm[k].Split(';').ElementAt(i).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                vbindausr = Result_TXT_Allgstamm[k].Split(';').ElementAt(j).Replace("\"", string.Empty);
                                vbindausr = Convert.ToString(Convert.ToInt64(vbindausr));
                                break;
                            }
                        }

                        #endregion

                        #region prüfen - Länge der Sachkonten

                        // SkrParameter receives the seven sample account numbers; only its effect
                        // on mand.LaengeSachkonten is read here, and a non-empty value marks the
                        // general-ledger length as derived ("ermittelt").
                        mand.SkrParameter(mand, sacht, fordauslpos, geldtransit, kasse, edv, svdr, vbindausr);

                        if (!string.IsNullOrEmpty(mand.LaengeSachkonten))
                        {
                            mand.Art_Laenge_Sachkonten = "ermittelt";
                        }

                        #endregion
                    }

                    #endregion

                    #region Debitoren & Kreditoren

                    #region Inits

                    List<string> fileAllg = new List<string>();
                    Result = new List<string>();

                    List<int> tmpD = new List<int>();
                    List<int> tmpK = new List<int>();
                    List<int> tmpGes = new List<int>();

                    #endregion

                    #region Kreditoren

                    // Lengths are gathered from the first column of every line of the first
                    // kreditoren*.txt found. The round trip through double drops leading zeros, so
                    // "0070001" counts as length 5; each length goes into the creditor list and
                    // into the combined list.
                    fileAllg = new List<string>(Directory.EnumerateFiles(PathZeitraum, "kreditoren*.txt".ToLower(), SearchOption.AllDirectories));

                    if (fileAllg.Count > 0)
                    {
                        Result = new List<string>(File.ReadAllLines(fileAllg[0], encoding));

                        foreach (string x in Result)
                        {
                            string konto18stellig = x.Split(';').ElementAt(0).Replace("\"", string.Empty);

                            double kontoZahl = 0;
                            if (double.TryParse(konto18stellig, out kontoZahl))
                            {
                                konto18stellig = kontoZahl.ToString();
                            }

                            tmpK.Add(konto18stellig.Length);
                            tmpGes.Add(konto18stellig.Length);
                        }
                    }

                    fileAllg.Clear();
                    Result.Clear();


                    #endregion


                    #region Debitoren

                    // Same pass for the first debitoren*.txt, filling the debtor list and the
                    // combined list.
                    fileAllg = new List<string>(Directory.EnumerateFiles(PathZeitraum, "debitoren*.txt".ToLower(), SearchOption.AllDirectories));

                    if (fileAllg.Count > 0)
                    {
                        Result = new List<string>(File.ReadAllLines(fileAllg[0], encoding));

                        foreach (string x in Result)
                        {
                            string konto18stellig = x.Split(';').ElementAt(0).Replace("\"", string.Empty);

                            double kontoZahl = 0;
                            if (double.TryParse(konto18stellig, out kontoZahl))
                            {
                                konto18stellig = kontoZahl.ToString();
                            }

                            tmpD.Add(konto18stellig.Length);
                            tmpGes.Add(konto18stellig.Length);
                        }
                    }

                    #endregion

                    #region Prüfung Argumente

                    // Personen_Laengen judges the three length lists and reports through
                    // mand.Result; on false the method returns a failed entry at once, without the
                    // saved-settings step.
                    mand.Personen_Laengen(mand, tmpD, tmpK, tmpGes);

                    if (!mand.Result)
                    {
                        mand.Mandantennummer = string.Empty;
                        mandantenstamm.Add(mand);
                        return mandantenstamm;
                    }

                    #endregion

                    #region Leerung Liste

                    tmpD.Clear();
                    tmpK.Clear();
                    tmpGes.Clear();
                    fileAllg.Clear();
                    Result.Clear();

                    fileAllgStammdaten.Clear();
                    Result_TXT_Allgstamm.Clear();

                    #endregion

                    #endregion
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                }


                #endregion


                #endregion

                #endregion
            }


            // Saved settings: a file named dtb_mandant2.csv anywhere below the path is handed to
            // MandantenstammGespeichert together with mand. This runs in both recognition modes
            // and also after a failed manual check whose error answer was not OK.
            List<string> fileMDSettings = new List<string>(Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories));
            if (fileMDSettings.Count > 0)
            {
                mand.MandantenstammGespeichert(mand, fileMDSettings);
            }

            mandantenstamm.Add(mand);
            return mandantenstamm;
        }

        /// <summary>
        /// Chooses the two input files from all .txt files below faktoren.Path_Import:
        /// kontenrahmen.txt (exact name, any case) only if debtors, creditors or general-ledger
        /// accounts are selected, and any name containing "journal" only if postings are selected.
        /// If several files match, the last one enumerated is used. The chart is processed before
        /// the journal, and either step is skipped when no file was chosen.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo info;
            string kontenrahmenKomplett = string.Empty;
            string buchungenKomplett = string.Empty;

            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                info = new FileInfo(file);

                string Datei = info.Name;

                if (Datei.ToLower().Equals("kontenrahmen.txt"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        kontenrahmenKomplett = info.FullName;
                    }
                }
                else if (Datei.ToLower().Contains("journal") && faktoren.Chk_Buchungen)
                {
                    buchungenKomplett = info.FullName;
                }
            }

            #region Ausführung

            if (!string.IsNullOrEmpty(kontenrahmenKomplett))
            {
                Kontenplan(kontenrahmenKomplett, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(buchungenKomplett))
            {
                Buchungen(buchungenKomplett, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion
        }


        /// <summary>
        /// Turns each chart line after the header into a general-ledger account, sub-account,
        /// debtor or creditor and appends it to the import lists, then sorts and de-duplicates
        /// those lists. Columns used: 0 account number, 1 name, and 2, which must be non-empty for
        /// the line to count.
        /// </summary>
        private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var strings = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            #region Hauptteil


            int y = 0;
            foreach (var x in strings.Skip(1))
            {
                // y counts data lines from 1 and is passed to ErrorResult to identify the failing
                // line.
                y = y + 1;

                // Fresh objects per line, so nothing from the previous line carries over.
                Sachkonto StammSachkonten = new Sachkonto();
                Unterkonto StammUnterkonten = new Unterkonto();
                Personenkonto StammPersonenkonten = new Personenkonto();

                #region try 

                try
                {
                    // The Int64 round trip drops leading zeros ("00012" becomes "12"); a number
                    // that is not an integer throws and lands in the catch below.
                    string kontoNummer = Convert.ToInt64(x[0].Replace("\"", "")).ToString();
                    var bezeichnung = x[2].Replace("\"", "");

                    // Lines whose third column is empty are skipped without any message, although
                    // the name itself is read from the second column.
                    if (bezeichnung == "")
                    {
                        continue;
                    }

                    #region Sachkonten

                    // The digit count decides the kind: shorter than Alt_Skr_Laenge_Personenkonten
                    // means general ledger, otherwise person account. Example with a
                    // person-account length of 5: "4400" is general ledger, "10001" a person
                    // account.
                    if (Convert.ToInt64(kontoNummer.Length) < faktoren.Alt_Skr_Laenge_Personenkonten)
                    {
                        StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                        StammSachkonten.AltKonto = kontoNummer;

                        double kontoZahl;
                        if (double.TryParse(StammSachkonten.AltKonto, out kontoZahl))
                        {
                            StammSachkonten.AltKonto = kontoZahl.ToString();
                        }

                        // The old number is mapped to the target chart; a non-numeric result means
                        // no mapping. Without a chart change such accounts go, marked Abgelehnt,
                        // to the static hint list; with a chart change they are dropped silently.
                        StammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammSachkonten.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(StammSachkonten.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                StammSachkonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(StammSachkonten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        #region Bezeichnung

                        StammSachkonten.KURZBEZ = x[1].Replace("\"", "");
                        StammSachkonten.BEZEICHNUNG = x[1].Replace("\"", "");

                        #endregion

                        #region Unterkonten

                        // A dot in the mapped number splits it: "1200.01" keeps "1200" as the
                        // account and hands "01", the name and "1200" to
                        // UnterkontoSachkontoErmitteln, after which the general-ledger account
                        // itself gets empty names.
                        string[] kontoTeile = StammSachkonten.KONTO.Split('.');

                        if (kontoTeile.Length > 1)
                        {
                            StammSachkonten.KONTO = kontoTeile[0];
                            StammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoTeile[1], StammSachkonten.BEZEICHNUNG, kontoTeile[0]);
                            StammSachkonten.KURZBEZ = "";
                            StammSachkonten.BEZEICHNUNG = "";
                        }

                        #endregion

                        if (double.TryParse(StammSachkonten.KONTO, out _))
                        {
                            // Sachkonto_Nummern_Erweitern runs only for a numeric number and
                            // receives the account object and faktoren.
                            StammSachkonten.Sachkonto_Nummern_Erweitern(StammSachkonten, faktoren);
                        }

                        // The general-ledger account is added in every case that reaches here; the
                        // sub-account only when its SATZARTUKTO reads "UK".
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(StammSachkonten);

                        if (StammUnterkonten.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(StammUnterkonten);
                        }
                    }
                    #endregion

                    #region Personenkonten

                    else
                    {
                        StammPersonenkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        StammPersonenkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                        StammPersonenkonten.AltKonto = kontoNummer;

                        double kontoZahl;
                        if (double.TryParse(StammPersonenkonten.AltKonto, out kontoZahl))
                        {
                            StammPersonenkonten.AltKonto = kontoZahl.ToString();
                        }

                        // Same mapping rule as for general-ledger accounts, using the
                        // person-account converter and the person-account hint list.
                        StammPersonenkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammPersonenkonten.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(StammPersonenkonten.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                StammPersonenkonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammPersonenkonten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                        else
                        {
                            // A multiplier above 1 widens the number: 10001 times 10 gives 100010.
                            // The result must lie between Neu_Skr_Von_Debitoren and
                            // Neu_Skr_Bis_Kreditoren inclusive; outside that range the user is
                            // asked, OK files the account under hints and continues, any other
                            // answer ends Kontenplan at once with the lists left unsorted.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                StammPersonenkonten.KONTO = Convert.ToString((Convert.ToInt64(StammPersonenkonten.KONTO)) * (faktoren.Multiplikator_Personenkonten));
                            }

                            if ((Convert.ToInt64(StammPersonenkonten.KONTO)) < (faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(StammPersonenkonten.KONTO)) > (faktoren.Neu_Skr_Bis_Kreditoren))
                            {
                                if (StammPersonenkonten.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammPersonenkonten);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                        StammPersonenkonten.KURZBEZ = x[1].Replace("\"", "");
                        StammPersonenkonten.BEZEICHNUNG = x[1].Replace("\"", "");


                        // Above Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren means
                        // debtor; everything else becomes a creditor. Example with bounds 9999 and
                        // 70000: 10001 is a debtor, 70000 a creditor.
                        if ((Convert.ToInt64(StammPersonenkonten.KONTO)) > (faktoren.Neu_Skr_Bis_Sachkonten) && (Convert.ToInt64(StammPersonenkonten.KONTO)) < (faktoren.Neu_Skr_Von_Kreditoren))
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(StammPersonenkonten);
                        }
                        else
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(StammPersonenkonten);
                        }
                    }

                    #endregion
                }
                catch (Exception exc)
                {
                    // ErrorResult gets the exception and the line counter; OK skips the line, any
                    // other answer ends Kontenplan before sorting.
                    if (StammSachkonten.ErrorResult(exc, y).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

                #endregion
            }

            strings.Clear();

            #endregion


            #region Nachbereitung

            #region Sortierung Sachkonten

            try
            {
                // Sorting by numeric KONTO and then grouping by KONTO keeps one entry per number;
                // OrderBy is stable and GroupBy keeps first-seen order, so the list stays sorted
                // and among duplicates the one read earliest from the file wins. A KONTO that is
                // not an integer throws, the message is shown, and the lists of this block stay as
                // they were from the failing step on.
                var liste_stamm_Sachkonten_Sortiert = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonto => Convert.ToInt64(StammSachkonto.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = liste_stamm_Sachkonten_Sortiert.ToList();

                var duplikate_Beseitung_Sachkonten = thirdPartyProvidersImport.ListeStammSachkonten.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammSachkonten = duplikate_Beseitung_Sachkonten.ToList();

                var liste_stamm_Unterkonten_Sortiert = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = liste_stamm_Unterkonten_Sortiert.ToList();

                var duplikate_Beseitung_Unterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammUnterkonten = duplikate_Beseitung_Unterkonten.ToList();

            }
            catch (Exception exc)
            {
                System.Windows.Forms.MessageBox.Show(exc.Message, "Hinweis Sortieren Sachkonten");
            }

            #endregion
        
            #region Sortierung Personenkonten

            try
            {
                // Same sort-then-deduplicate rule for debtors and creditors, with its own error
                // message.
                var liste_stamm_Debitoren_Sortiert = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = liste_stamm_Debitoren_Sortiert.ToList();

                var liste_stamm_Kreditoren_Sortiert = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = liste_stamm_Kreditoren_Sortiert.ToList();

                var duplikate_Beseitung_Debitoren = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammDebitoren = duplikate_Beseitung_Debitoren.ToList();

                var duplikate_Beseitung_Kreditoren = thirdPartyProvidersImport.ListeStammKreditoren.GroupBy(x => x.KONTO).Select(y => y.First());
                thirdPartyProvidersImport.ListeStammKreditoren = duplikate_Beseitung_Kreditoren.ToList();
            }
            catch (Exception exc)
            {
                System.Windows.Forms.MessageBox.Show(exc.Message, "Hinweis Sortieren Personenkonten");
            }

            #endregion

            #endregion
        }


        /// <summary>
        /// Turns each journal line after the header into a Buchung plus up to two VAT postings.
        /// Columns used: 0 record number, 1 document number, 2 document date, 3 text, 4 amount, 5
        /// account, 6 BetragSoll, 7 counter account, 8 BetragHaben, 9 and 10 account and amount for
        /// BuchungUstSoll, 11 and 12 the same for BuchungUstHaben. A line with too few fields
        /// throws and goes to ErrorResult.
        /// </summary>
        public void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var strings = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int y = 0;
            foreach (var x in strings.Skip(1))
            {
                y = y + 1;

                Buchung Stamm = new Buchung();
                Unterkonto StammUnterkonten = new Unterkonto();

                try
                {
                    Stamm.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Stamm.Buchungssatznummer = x[0].Replace("\"", "");
                    // The record number doubles as sort key, and also as BELEGNR2 when
                    // faktoren.ZalvoVo matches the one value tested here, ignoring case.
                    Stamm.SortNumber = Stamm.Buchungssatznummer;

                    if (faktoren.ZalvoVo.ToLower() == "addison")
                    {
                        Stamm.BELEGNR2 = Stamm.SortNumber;
                    }

                    // An empty account column falls back to faktoren.Neu_Skr_VerrechnungsKonto;
                    // the counter account below follows the same rule.
                    if (string.IsNullOrEmpty(x[5].Replace("\"", "")))
                    {
                        Stamm.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else
                    {
                        Stamm.AltKonto = x[5].Replace("\"", "");
                    }

                    double kontoZahl;
                    if (double.TryParse(Stamm.AltKonto, out kontoZahl))
                    {
                        Stamm.AltKonto = kontoZahl.ToString();
                    }

                    // ueberspringen carries the answer of SkipKonto_Check: true drops the whole line,
                    // VAT parts included. Integer-looking accounts are checked without leading
                    // zeros, others as read.
                    bool ueberspringen = false;
                    if (double.TryParse(Stamm.AltKonto, out _))
                    {
                        ueberspringen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Stamm.AltKonto).ToString());
                    }
                    else
                    {
                        ueberspringen = kontenrahmen_Alt.SkipKonto_Check(Stamm.AltKonto);
                    }

                    if (ueberspringen)
                    {
                        continue;
                    }

                    // Ermitteln_Konto maps the account; if it flags the posting as Abgelehnt, the
                    // line goes to the static hint list and nothing more is built. A flagged line
                    // has already left the loop, so the second Abgelehnt check below reflects only
                    // Ermitteln_Gegenkonto.
                    Stamm.KONTO = Stamm.Ermitteln_Konto(faktoren, kontenrahmen_Alt, StammUnterkonten).ToString();

                    if (Stamm.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Stamm);
                        continue;
                    }

                    if (string.IsNullOrEmpty(x[7].Replace("\"", "")))
                    {
                        Stamm.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else
                    {
                        Stamm.AltGegenkonto = x[7].Replace("\"", "");
                    }


                    if (double.TryParse(Stamm.AltGegenkonto, out kontoZahl))
                    {
                        Stamm.AltGegenkonto = kontoZahl.ToString();
                    }


                    if (double.TryParse(Stamm.AltGegenkonto, out _))
                    {
                        ueberspringen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Stamm.AltGegenkonto).ToString());
                    }
                    else
                    {
                        ueberspringen = kontenrahmen_Alt.SkipKonto_Check(Stamm.AltGegenkonto);
                    }

                    if (ueberspringen)
                    {
                        continue;
                    }

                    Stamm.GEGENKONTO = Stamm.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, StammUnterkonten).ToString();

                    if (Stamm.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Stamm);
                        continue;
                    }

                    Stamm.BETRAG = Convert.ToDouble(x[4].Replace("\"", ""));

                    // A zero amount drops the line before its VAT columns are looked at, so no VAT
                    // postings are created for it.
                    if (Stamm.BETRAG == 0d)
                    {
                        continue;
                    }

                    Stamm.BetragSoll = Convert.ToDouble(x[6].Replace("\"", ""));
                    Stamm.BetragHaben = Convert.ToDouble(x[8].Replace("\"", ""));
                    Stamm.BELEGNR = x[1].Replace("\"", "");
                    Stamm.BELEGDATUM = x[2].Replace("\"", "");
                    
                    // The document date is passed with faktoren to
                    // BelegdatumsPruefung_mit_BuchungsdatumTag and then also used as posting date.
                    // Parsing follows the current culture; e.g. "15.03.2021" under a German
                    // culture gives WjMonat 3 and year "2021", the calendar month regardless of
                    // fiscal start.
                    Stamm.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Stamm.BELEGDATUM), faktoren);

                    Stamm.BUCHUNGSDATUMTAG = Stamm.BELEGDATUM;
                    Stamm.WjMonat = DateTime.Parse(Stamm.BUCHUNGSDATUMTAG).Month;

                    Stamm.KaldenderJahrJahr = DateTime.Parse(Stamm.BUCHUNGSDATUMTAG).Year.ToString();
                    Stamm.KaldenderJahrMonat = DateTime.Parse(Stamm.BUCHUNGSDATUMTAG).Month.ToString();


                    // Semicolons in the text are replaced by hyphens, so the text can never carry
                    // a field separator into the output.
                    Stamm.BUCHUNGSTEXT = x[3].Replace("\"", "").Replace(";", "-");

                    // Columns 9 to 12 are kept in the free fields; a non-empty field 9 or 11 later
                    // triggers a VAT posting.
                    Stamm.BU_FREIESFELD9 = x[9].Replace("\"", "");
                    Stamm.BU_FREIESFELD10 = x[10].Replace("\"", "");
                    Stamm.BU_FREIESFELD11 = x[11].Replace("\"", "");
                    Stamm.BU_FREIESFELD12 = x[12].Replace("\"", "");


                    #region Buchungsschlüssel


                    // Both type checks receive the old numbers as Int64, so an account that is not
                    // an integer ends in the error handler here.
                    Stamm.KontoTypKontoEinzelbuchung(Convert.ToInt64(Stamm.AltKonto), faktoren);

                    Stamm.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Stamm.AltGegenkonto), faktoren);

                    // Key 7 is set when account or counter account equals
                    // faktoren.Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred, checked in that
                    // order, and the amount is copied into BetragSaldovortrag; every other line
                    // gets key 4. Both account numbers are read as Int32 here.
                    if (Convert.ToInt32(Stamm.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt32(Stamm.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Stamm.BUCHUNGSSL = "7";
                        Stamm.BetragSaldovortrag = Stamm.BETRAG;
                    }

                    else if (Convert.ToInt32(Stamm.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt32(Stamm.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Stamm.BUCHUNGSSL = "7";
                        Stamm.BetragSaldovortrag = Stamm.BETRAG;
                    }

                    else if (Convert.ToInt32(Stamm.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt32(Stamm.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Stamm.BUCHUNGSSL = "7";
                        Stamm.BetragSaldovortrag = Stamm.BETRAG;
                    }

                    else
                    {
                        Stamm.BUCHUNGSSL = "4";
                    }

                    #endregion


                    // The main posting is added before its VAT postings, so each VAT posting
                    // follows its source line in ListeBuchung. An exception inside either VAT
                    // helper reaches the catch below after the main posting has already been
                    // added.
                    thirdPartyProvidersImport.ListeBuchung.Add(Stamm);

                    if (Stamm.BU_FREIESFELD9 != "")
                    {
                        BuchungUstSoll(Stamm, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }

                    if (Stamm.BU_FREIESFELD11 != "")
                    {
                        BuchungUstHaben(Stamm, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }
                }
                catch (Exception exc)
                {
                    // OK skips to the next line; any other answer stops the journal import,
                    // keeping the postings already added.
                    if (Stamm.ErrorResult(exc, y).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            strings.Clear();
        }

        /// <summary>
        /// Builds the VAT posting for column 9: a new Buchung constructed from the main posting
        /// gets the mapped and widened VAT account from BU_FREIESFELD9 as KONTO, the main posting's
        /// KONTO as GEGENKONTO, and the amount from BU_FREIESFELD10 with its sign unchanged.
        /// Mapping and widening run before the zero test, so a VAT account that is not an integer
        /// throws even when the amount is zero; a zero amount only keeps the posting out of the
        /// list.
        /// </summary>
        private void BuchungUstSoll(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            #region Ust-Buchung - Haben

            Buchung UstBuchungHaben1 = new Buchung(buchung);

            // The main posting's account is captured before KONTO is overwritten, since it becomes
            // the counter account.
            var gegenkonto_orig = UstBuchungHaben1.KONTO;

            // AltKonto is set to "0" before NEU_KontoNummernErweiternKonto receives it together
            // with the mapped account.
            UstBuchungHaben1.AltKonto = "0";
            UstBuchungHaben1.KONTO = UstBuchungHaben1.BU_FREIESFELD9;
            UstBuchungHaben1.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(UstBuchungHaben1.KONTO, faktoren.KrWechselAktiv);
            UstBuchungHaben1.NEU_KontoNummernErweiternKonto(Convert.ToInt64(UstBuchungHaben1.KONTO), UstBuchungHaben1.AltKonto, faktoren);

            UstBuchungHaben1.GEGENKONTO = gegenkonto_orig;

            UstBuchungHaben1.BETRAG = Convert.ToDouble(UstBuchungHaben1.BU_FREIESFELD10);

            if (UstBuchungHaben1.BETRAG == 0d)
            {
                return;
            }

            thirdPartyProvidersImport.ListeBuchung.Add(UstBuchungHaben1);

            #endregion
        }

        /// <summary>
        /// Counterpart for column 11: the VAT account from BU_FREIESFELD11 becomes KONTO, the
        /// counter account stays the main posting's GEGENKONTO, and the amount from BU_FREIESFELD12
        /// is negated, so 19 becomes -19. As in BuchungUstSoll, mapping runs before the zero test
        /// and a zero amount is not added.
        /// </summary>
        private void BuchungUstHaben(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            #region Ust-Buchung - Haben

            Buchung UstBuchungHaben1 = new Buchung(buchung);

            var gegenkonto_orig = UstBuchungHaben1.GEGENKONTO;

            UstBuchungHaben1.AltKonto = "0";
            UstBuchungHaben1.KONTO = UstBuchungHaben1.BU_FREIESFELD11;
            UstBuchungHaben1.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(UstBuchungHaben1.KONTO, faktoren.KrWechselAktiv);
            UstBuchungHaben1.NEU_KontoNummernErweiternKonto(Convert.ToInt64(UstBuchungHaben1.KONTO), UstBuchungHaben1.AltKonto, faktoren);

            UstBuchungHaben1.GEGENKONTO = gegenkonto_orig;

            UstBuchungHaben1.BETRAG = (Convert.ToDouble(UstBuchungHaben1.BU_FREIESFELD12))*-1;

            if (UstBuchungHaben1.BETRAG == 0d)
            {
                return;
            }

            thirdPartyProvidersImport.ListeBuchung.Add(UstBuchungHaben1);

            #endregion
        }


        #endregion
    }
}
