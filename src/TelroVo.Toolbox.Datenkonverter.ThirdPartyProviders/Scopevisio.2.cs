/*
 * Converts semicolon-separated exports (firma.txt, kontenplan.txt, debitoren.txt, kreditoren.txt,
 * sachkontenblaetter.txt, buchungen.txt) into company master data, account master lists and
 * postings for the import. CanConvert recognises a delivery by its file names.
 * MandantenstammAusWirtschaftsjahr builds a single Mandantenstamm from firma.txt and derives key
 * accounts and account lengths from the chart and the personal-account files. DatenEinlesen finds
 * the files below faktoren.Path_Import and runs Sachkonten, Debitoren, Kreditoren and then
 * Buchungen, which append to lists on the ThirdPartyProvidersImport passed in; rejected accounts
 * go to static hint lists on that type. Every file is read with the encoding property, and
 * ErrorResult's answer on a failing row decides between skipping the row and ending that import
 * step.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Holds no data of its own apart from the settable encoding and flag properties. The lists it
    /// fills belong to the ThirdPartyProvidersImport instance passed to DatenEinlesen, and hint
    /// entries go to static lists on that type.
    /// </summary>
    class Scopevisio : IThirdPartyProvider
    {
        /// <summary>
        /// The label matches how postings are handed on: Buchungen gives ordinary rows the key "4"
        /// and finally calls Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        /// <summary>
        /// Code page 1252 by default. Every ReadAllLines and PrepareData call in this class reads
        /// with it, so changing it changes how non-ASCII characters in all six input files are
        /// decoded.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Only these three flags are settable; every other flag below is a fixed getter, so a
        /// caller cannot switch those sections for this provider.
        /// </summary>
        public bool Automatically { get; set; } = false;
        public bool cbx_Aufbereitung_Enabled { get; set; } = false;
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// Bookings, debtors, financial accounting, creditors and G/L accounts are offered and
        /// preselected. Mandant is preselected but not offered for change. Assets, open-item lists
        /// and balance lists are neither offered nor selected.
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
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;
        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => false;

        public bool skipKonten_Standard => true;

        /// <summary>
        /// Prefix handling is switched off completely, and both prefix values are zero.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// ToString is not overridden here, so this yields the namespace-qualified type name. The
        /// code below takes the part after the last dot, "Scopevisio", as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }

        /// <summary>
        /// Detects a delivery by file names alone; file contents are not opened.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string EINZELPLATZ = "firma.txt";
            string kontenplan = "kontenplan.txt";
            string debitoren = "debitoren.txt";
            string kreditoren = "kreditoren.txt";
            string sachkonten = "sachkontenblaetter.txt";
            bool existiereKontenplan = false;
            bool existiereEinzelplatz = false;
            bool existiereDebitoren = false;
            bool existiereKreditoren = false;
            bool existiereSachkonten = false;

            foreach (string item in FremdanbieterInfos)
            {
                FileInfo einzelDatei = new FileInfo(item);

                // Only the file name is compared, after lower-casing, so the folder and the letter
                // case of the delivered name do not matter. A file can match at most one of the
                // five names.
                if (einzelDatei.Name.ToLower().Equals(EINZELPLATZ))
                {
                    existiereEinzelplatz = true;
                }

                if (einzelDatei.Name.ToLower().Equals(sachkonten))
                {
                    existiereSachkonten = true;
                }

                if (einzelDatei.Name.ToLower().Equals(kontenplan))
                {
                    existiereKontenplan = true;
                }

                if (einzelDatei.Name.ToLower().Equals(debitoren))
                {
                    existiereDebitoren = true;
                }

                if (einzelDatei.Name.ToLower().Equals(kreditoren))
                {
                    existiereKreditoren = true;
                }
            }

            // buchungen.txt is not required here, although DatenEinlesen uses it when present. An
            // empty input or any missing file gives false, and extra files are ignored.
            return existiereSachkonten && existiereKontenplan && existiereEinzelplatz && existiereDebitoren && existiereKreditoren;
        }

        /// <summary>
        /// Returns a new single-entry list on each call; SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> embeddedProvider_Liste = new List<string>();
            embeddedProvider_Liste.Add("Scopevisio");
            return embeddedProvider_Liste;
        }

        /// <summary>
        /// True only when ProviderName equals the one embedded name exactly, including letter case.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool success = false;
            EmbeddedProvider();
            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    success = true;
                    break;
                }
            }

            return success;
        }


        /// <summary>
        /// Builds the company record for one period folder in this order: manual check, firma.txt
        /// fields, key accounts and account lengths, then stored values from dtb_mandant2.csv.
        /// Every return hands back a list holding just this one record. The early returns mark
        /// failure with Result false and an empty Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Liste_Datenkreise = new List<Mandantenstamm>();
            FileInfo einzelDatei;
            string einzelPath;
            List<string> mandantenStammOriginaldaten = new List<string>();
            Mandantenstamm stamm_Datenkreis = new Mandantenstamm();
            // Only the exact value "manuell" runs FremdanbieterCheckManuell, which sets Result on
            // the record. Any other value treats the provider as already recognised.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, stamm_Datenkreis);
            }
            else
                stamm_Datenkreis.Result = true;

            if (!stamm_Datenkreis.Result)
            {
                // If the manual check failed and ErrorResult answers "OK", the record goes back
                // with an empty Mandantennummer. For any other answer, firma.txt and the length
                // search are skipped, and the method goes straight to the dtb_mandant2.csv lookup
                // with Result still false.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    stamm_Datenkreis.Mandantennummer = string.Empty;

                    Liste_Datenkreise.Add(stamm_Datenkreis);
                    return Liste_Datenkreise;
                }
            }
            else
            {
                List<string> debitorenpath = new List<string>();
                // The whole tree below PathZeitraum is searched. Two or more firma.txt files stop
                // the method: Error_AnzahlJahre_Result gets the count and the short provider name,
                // and the record returns with Result false. With no firma.txt, no company fields
                // are read, but the length search still runs.
                debitorenpath = Directory.EnumerateFiles(PathZeitraum, "firma.txt".ToLower(), SearchOption.AllDirectories).ToList();
                if (debitorenpath.Count > 1)
                {
                    string message_anzahl = stamm_Datenkreis.Error_AnzahlJahre_Result(debitorenpath.Count, NameDerKlasse.Split('.').Last()).ToString();
                    debitorenpath.Clear();
                    stamm_Datenkreis.Mandantennummer = string.Empty;
                    stamm_Datenkreis.Result = false;
                    Liste_Datenkreise.Add(stamm_Datenkreis);
                    return Liste_Datenkreise;
                }

                try
                {
                    // Only reached with at most one firma.txt, so this loop reads one file or
                    // none.
                    foreach (string path in Directory.EnumerateFiles(PathZeitraum, "firma.txt".ToLower(), SearchOption.AllDirectories))
                    {
                        einzelDatei = new FileInfo(path);
                        string dateiName = einzelDatei.Name.ToLower();
                        einzelPath = einzelDatei.FullName;
                        try
                        {
                            mandantenStammOriginaldaten = File.ReadAllLines(einzelPath, encoding).ToList();
                            // Every line, starting with the first, writes the same fields, so with
                            // several lines the last one decides, and an empty file changes
                            // nothing. Quotes are removed after splitting, so a semicolon inside a
                            // quoted value shifts the later columns.
                            for (int j = 0; j < mandantenStammOriginaldaten.Count; j++)
                            {
                                string[] Spalte = mandantenStammOriginaldaten[j].Split(';');
                                stamm_Datenkreis.Name1 = Spalte[0].Replace("\"", "");
                                stamm_Datenkreis.Kurzbezeichnung = Spalte[0].Replace("\"", "");
                                stamm_Datenkreis.UstID = Spalte[1].Replace("\"", "");
                                // Quotes and the text SKR are stripped before parsing, so "SKR04"
                                // gives 4 and SKR is stored as "4" with SkrArt "angeliefert". A
                                // value that is still not an integer after stripping leaves both
                                // fields as they were.
                                if ((!string.IsNullOrEmpty(Spalte[2].Replace("\"", ""))) && Int32.TryParse(Spalte[2].Replace("\"", string.Empty).Replace("SKR", string.Empty), out int skr))
                                {
                                    stamm_Datenkreis.SKR = skr.ToString();

                                    stamm_Datenkreis.SkrArt = "angeliefert";
                                }
                                stamm_Datenkreis.Hauswaehrung = Spalte[3].Replace("\"", "");
                                stamm_Datenkreis.SteuerNummer = Spalte[7].Replace("\"", "");
                                // PathOriginalFibu is the folder of firma.txt, and Provider is the
                                // short class name, "Scopevisio".
                                stamm_Datenkreis.PathOriginalFibu = einzelDatei.DirectoryName;
                                stamm_Datenkreis.Provider = NameDerKlasse.Split('.').Last();
                                stamm_Datenkreis.Result = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A read or column error in firma.txt is only shown. For example, a
                            // line with fewer than eight fields throws at its first missing
                            // column, and the fields assigned before that column stay set.
                            System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                        }
                    }
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }

                // L KONTENLAENGE FINDEN, (Sachkontenlaenge, Personenkontenlaenge)
                try
                {
                    // Any exception in this block is swallowed by the empty catch below, such as a
                    // non-numeric account number in a matched chart row or a missing column. The
                    // steps after the failing one are skipped, the record keeps what was set so
                    // far, and the method continues with the dtb_mandant2.csv lookup.
                    List<string> liste_kontenplan_path = new List<string>();
                    List<string> liste_kontenplan_original = new List<string>();
                    List<string> liste_debitoren_path = new List<string>();
                    List<string> liste_debitoren = new List<string>();
                    List<int> liste_laengen_debitoren = new List<int>();
                    List<int> liste_laengen_kreditoren = new List<int>();
                    List<int> liste_laengen_alle = new List<int>();

                    liste_kontenplan_path = Directory.EnumerateFiles(PathZeitraum, "kontenplan.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    // Only the first kontenplan.txt found is read, and row 0 is skipped as a
                    // heading. Column 0 holds the account number, and column 1 holds the text that
                    // each of the seven searches below matches by its lower-cased start.
                    if (liste_kontenplan_path.Count > 0)
                    {
                        int spalteAufbereitungsart = 1;
                        int spalteKonto = 0;

                        string gefundenkonto_bank = string.Empty;
                        string gefundenkonto_forderungen = string.Empty;
                        string gefundenkonto_transit = string.Empty;
                        string gefundenkonto_kasse = string.Empty;
                        string gefundenkonto_edv = string.Empty;
                        string gefundenkonto_svsachkonten = string.Empty;
                        string gefundenkonto_verbindlichkeiten = string.Empty;

                        liste_kontenplan_original = File.ReadAllLines(liste_kontenplan_path[0], encoding).ToList();
                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                gefundenkonto_bank = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                // Each search keeps only the first matching row. The round trip
                                // through Int64 drops leading zeros, so "01200" becomes "1200". An
                                // account that is not found stays an empty string.
                                gefundenkonto_bank = Convert.ToString(Convert.ToInt64(gefundenkonto_bank));

                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                gefundenkonto_forderungen = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_forderungen = Convert.ToString(Convert.ToInt64(gefundenkonto_forderungen));
                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("transit"))
                            {
                                gefundenkonto_transit = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_transit = Convert.ToString(Convert.ToInt64(gefundenkonto_transit));
                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                gefundenkonto_kasse = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_kasse = Convert.ToString(Convert.ToInt64(gefundenkonto_kasse));
                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                gefundenkonto_edv = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_edv = Convert.ToString(Convert.ToInt64(gefundenkonto_edv));
                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                            {
                                gefundenkonto_svsachkonten = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_svsachkonten = Convert.ToString(Convert.ToInt64(gefundenkonto_svsachkonten));
                                break;
                            }
                        }

                        for (int i = 1; i < liste_kontenplan_original.Count; i++)
                        {
                            if (liste_kontenplan_original[i].Split(';').ElementAt(spalteAufbereitungsart).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                gefundenkonto_verbindlichkeiten = liste_kontenplan_original[i].Split(';').ElementAt(spalteKonto).Replace("\"", string.Empty);
                                gefundenkonto_verbindlichkeiten = Convert.ToString(Convert.ToInt64(gefundenkonto_verbindlichkeiten));
                                break;
                            }
                        }

                        // The seven accounts are passed by position in this order: bank,
                        // receivables, transit, cash, EDV, G/L balance carried forward, payables.
                        // Swapping two arguments would give SkrParameter the wrong account for a
                        // role.
                        stamm_Datenkreis.SkrParameter(
                                stamm_Datenkreis,
                                gefundenkonto_bank,
                                gefundenkonto_forderungen,
                                gefundenkonto_transit,
                                gefundenkonto_kasse,
                                gefundenkonto_edv,
                                gefundenkonto_svsachkonten,
                                gefundenkonto_verbindlichkeiten);

                        // The length source is marked "ermittelt" only when SkrParameter filled
                        // LaengeSachkonten; otherwise Art_Laenge_Sachkonten is left as it was.
                        if (!string.IsNullOrEmpty(stamm_Datenkreis.LaengeSachkonten))
                        {
                            stamm_Datenkreis.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    // Lengths come from column 1 of the first debitoren.txt, skipping its heading
                    // row. Each length goes into both the debtor list and the combined list that
                    // Personen_Laengen receives.
                    liste_debitoren_path = Directory.EnumerateFiles(PathZeitraum, "debitoren.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    if (liste_debitoren_path.Count > 0)
                    {
                        liste_debitoren = File.ReadAllLines(liste_debitoren_path[0], encoding).ToList();
                        foreach (var item in liste_debitoren.Skip(1))
                        {
                            string kontonummer = item.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            // A numeric value is normalised through double, so "010001" counts as
                            // 5 digits. A non-numeric value is counted with its raw length after
                            // quote removal.
                            if (double.TryParse(kontonummer, out _))
                                kontonummer = (double.Parse(kontonummer)).ToString();

                            liste_laengen_debitoren.Add(kontonummer.Length);
                            liste_laengen_alle.Add(kontonummer.Length);
                        }
                    }
                    liste_debitoren_path.Clear();
                    liste_debitoren.Clear();

                    // After clearing, the same path and line lists are reused for kreditoren.txt.
                    // Its lengths go into the creditor list and the combined list.
                    liste_debitoren_path = Directory.EnumerateFiles(PathZeitraum, "kreditoren.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    if (liste_debitoren_path.Count > 0)
                    {
                        liste_debitoren = File.ReadAllLines(liste_debitoren_path[0], encoding).ToList();
                        foreach (var item in liste_debitoren.Skip(1))
                        {
                            string kontonummer = item.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            if (double.TryParse(kontonummer, out _))
                                kontonummer = (double.Parse(kontonummer)).ToString();

                            liste_laengen_kreditoren.Add(kontonummer.Length);
                            liste_laengen_alle.Add(kontonummer.Length);
                        }
                    }

                    // Personen_Laengen evaluates the three length lists; empty lists are passed as
                    // they are when a file is missing. If it sets Result false, the record returns
                    // at once with an empty Mandantennummer, and the dtb_mandant2.csv lookup is
                    // skipped.
                    stamm_Datenkreis.Personen_Laengen(stamm_Datenkreis, liste_laengen_debitoren, liste_laengen_kreditoren, liste_laengen_alle);
                    if (!stamm_Datenkreis.Result)
                    {
                        stamm_Datenkreis.Mandantennummer = string.Empty;
                        Liste_Datenkreise.Add(stamm_Datenkreis);
                        return Liste_Datenkreise;
                    }
                    if (!string.IsNullOrEmpty(stamm_Datenkreis.LaengePersonenkonten))
                    {
                        // Marked "ermittelt" only when Personen_Laengen filled
                        // LaengePersonenkonten.
                        stamm_Datenkreis.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    liste_laengen_debitoren.Clear();
                    liste_laengen_kreditoren.Clear();
                    liste_laengen_alle.Clear();

                    liste_debitoren_path.Clear();
                    liste_debitoren.Clear();
                    liste_kontenplan_path.Clear();
                    liste_kontenplan_original.Clear();
                }
                catch (Exception)
                {
                }
            }

            //Festlegen Zeitraum und Datenkreis
            List<string> paths = new List<string>();
            // Runs on every path that has not returned above, including a failed manual check
            // whose ErrorResult answer was not "OK". Only the exact name dtb_mandant2.csv is
            // matched, anywhere below PathZeitraum. All found paths go to
            // MandantenstammGespeichert together with the record built so far.
            paths = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (paths.Count > 0)
            {
                stamm_Datenkreis.MandantenstammGespeichert(stamm_Datenkreis ,paths);
            }

            Liste_Datenkreise.Add(stamm_Datenkreis);

            return Liste_Datenkreise;
        }

        /// <summary>
        /// Imports the provider files below faktoren.Path_Import into the lists of
        /// thirdPartyProvidersImport. During the scan, the master-data files are only remembered
        /// and are read afterwards, while the two posting files are read at once. A file type is
        /// taken only when its Faktoren checkbox is set.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo einzelDatei;

            List<string> originalBuchungen = new List<string>();
            List<string> originalSachkontenblaetter = new List<string>();

            string path_Sachkonten = string.Empty;
            string path_Debitoren = string.Empty;
            string path_Kreditoren = string.Empty;
            string path_Buchungen = string.Empty;
            string path_Sachkontenblaetter = string.Empty;

            // Names are compared in lower case here, as in CanConvert. If a name occurs in
            // several subfolders, the last file found wins.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                einzelDatei = new FileInfo(item);

                if (einzelDatei.Name.ToLower().Equals("debitoren.txt"))
                {
                    // kontenplan.txt depends on Chk_Sachkonten, while sachkontenblaetter.txt and
                    // buchungen.txt both depend on Chk_Buchungen.
                    if (faktoren.Chk_Debitoren)
                        path_Debitoren = einzelDatei.FullName;
                }

                else if (einzelDatei.Name.ToLower().Equals("kreditoren.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                        path_Kreditoren = einzelDatei.FullName;
                }
                else if (einzelDatei.Name.ToLower().Equals("kontenplan.txt"))
                {
                    if (faktoren.Chk_Sachkonten)
                        path_Sachkonten = einzelDatei.FullName;
                }
                else if (einzelDatei.Name.ToLower().Equals("sachkontenblaetter.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Sachkontenblaetter = einzelDatei.FullName;

                        try
                        {
                            // If the read fails, the message is shown but the path stays set.
                            // Buchungen below then still runs, with the lines of an earlier
                            // sachkontenblaetter.txt or with none.
                            originalSachkontenblaetter = File.ReadAllLines(path_Sachkontenblaetter, encoding).ToList();
                        }
                        catch (Exception ex)
                        {
                            System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Import Sachkontenblätter", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                        }
                    }
                }

                else if (einzelDatei.Name.ToLower().Equals("buchungen.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = einzelDatei.FullName;
                        try
                        {
                            List<string> OriginalBuchungen_kompl = new List<string>();
                            // Unlike the path, the kept journal rows are appended, so rows from
                            // every buchungen.txt found end up in one list. Row 0 is skipped as a
                            // heading. A row with fewer than five fields throws, and the catch
                            // stops the filtering of the rest of that file.
                            OriginalBuchungen_kompl = File.ReadAllLines(path_Buchungen, encoding).ToList();
                            // schmeisst alle alten Sachkontenblatt - Buchungen raus, für die Zeilen im Buchungsjournal
                            for (int i = 1; i < OriginalBuchungen_kompl.Count; i++)
                            {
                                // Keeps only journal rows whose account (column 4, scaled by the
                                // G/L multiplier) lies above the G/L account range, that is, rows
                                // on personal accounts. Buchungen uses them to replace the
                                // collective accounts. A row with a non-numeric account is
                                // skipped.
                                string[] journalSpalten = OriginalBuchungen_kompl[i].Split(';');
                                // Example: with Multiplikator_Sachkonten 1 and
                                // Neu_Skr_Bis_Sachkonten 9999, account 10001 is kept and account
                                // 1200 is dropped. With a multiplier of 10, account 1200 becomes
                                // 12000 and is kept.
                                if (Int64.TryParse(journalSpalten[4].Replace("\"", ""), out long journalKonto) && (journalKonto * faktoren.Multiplikator_Sachkonten) > faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    originalBuchungen.Add(OriginalBuchungen_kompl[i]);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Import Buchungen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                        }
                    }
                }

            }

            // The three master-data imports run in this order, and each appends to and sorts its
            // own list on thirdPartyProvidersImport. The posting import comes last.
            if (!string.IsNullOrEmpty(path_Sachkonten))
                Sachkonten(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(path_Debitoren))
                Debitoren(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(path_Kreditoren))
                Kreditoren(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);


            // Postings are converted when Sachkontenblaetter.txt was found; without a Buchungen.txt
            // the collective accounts stay as they are.
            if (!string.IsNullOrEmpty(path_Sachkontenblaetter))
                Buchungen(originalSachkontenblaetter, originalBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

        }

        #region private Methoden

        /// <summary>
        /// Reads debitoren.txt into debtor accounts. PrepareData splits each line on semicolons,
        /// and quotes are removed per field afterwards. A record is added only at the end of the
        /// try block, so skipped, rejected and failing rows never reach ListeStammDebitoren.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> splitterliste = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i = 0;
            foreach (string[] s in splitterliste)
            {
                // i counts every row, skipped ones included, starting at 1. It is the row number
                // passed to ErrorResult.
                i++;
                Personenkonto stammDebitoren = new Personenkonto();
                try
                {
                    // --------------------
                    // Pflichtfelder
                    // --------------------
                    // Konto.ALTKONTO
                    stammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammDebitoren.AltKonto = s[1].Replace("\"", "");
                    // The old account in column 1 is normalised through double, so "010001"
                    // becomes "10001". A non-numeric value, such as a heading, drops the row
                    // without any hint.
                    if (Double.TryParse(stammDebitoren.AltKonto, out _))
                        stammDebitoren.AltKonto = Double.Parse(stammDebitoren.AltKonto).ToString();
                    else
                        continue;

                    // A non-numeric result means the chart mapping gave no account. Without a
                    // chart change, the record is marked Abgelehnt and listed as a hint; with a
                    // chart change, it is dropped silently.
                    stammDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                    if (Double.TryParse(stammDebitoren.KONTO, out _))
                    {
                        // With Multiplikator_Personenkonten 10, account 10001 becomes 100010,
                        // which is then checked against Neu_Skr_Von_Debitoren and
                        // Neu_Skr_Bis_Debitoren. The non-short-circuit | gives the same result as
                        // || here; both sides are always evaluated.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stammDebitoren.KONTO = Convert.ToString(Convert.ToInt64(stammDebitoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                        if (Convert.ToInt64(stammDebitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren | Convert.ToInt64(stammDebitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // For an account outside that range, OK from Error_Multiplizieren
                            // lists the record and skips it. Any other answer ends the debtor
                            // import at once, so the sort at the end does not run.
                            if (stammDebitoren.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                // The hint lists are reached through the ThirdPartyProvidersImport
                                // type, not the passed instance, so they gather entries across
                                // instances and calls.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammDebitoren);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else 
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammDebitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammDebitoren);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) 
                            continue;
                    }
                    
                    // Column 2 fills both the short and the long name. The collective account in
                    // column 3 goes through the G/L mapping. An empty result skips
                    // VerdichtungskontoErweitern, and a non-empty non-numeric result throws at
                    // Convert.ToInt64 and goes to ErrorResult.
                    stammDebitoren.KURZBEZ = s[2].Replace("\"", "");
                    stammDebitoren.BEZEICHNUNG = s[2].Replace("\"", "");
                    stammDebitoren.VERDICHTKONTO = s[3].Replace("\"", "");

                    stammDebitoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammDebitoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    if (!string.IsNullOrEmpty(stammDebitoren.VERDICHTKONTO))
                        stammDebitoren.VerdichtungskontoErweitern(Convert.ToInt64(stammDebitoren.VERDICHTKONTO), faktoren);

                    // The remaining fields are copied by fixed position up to column 34. A row
                    // with fewer fields throws IndexOutOfRangeException and is handled by
                    // ErrorResult like any other failure.
                    stammDebitoren.USTID = s[5].Replace("\"", "");

                    stammDebitoren.KREDITLIMIT = s[7].Replace("\"", "");
                    stammDebitoren.STEUERNUMMER = s[9].Replace("\"", "");
                    stammDebitoren.PLZ = s[12].Replace("\"", "");
                    stammDebitoren.ORT = s[13].Replace("\"", "");
                    stammDebitoren.STRASSE = s[14].Replace("\"", "");
                    stammDebitoren.TELEFON1 = s[17].Replace("\"", "");
                    stammDebitoren.TELEFAX = s[18].Replace("\"", "");
                    stammDebitoren.EMAIL = s[19].Replace("\"", "");
                    stammDebitoren.IBAN1 = s[23].Replace("\"", "");
                    stammDebitoren.SWIFT1 = s[24].Replace("\"", "");
                    stammDebitoren.BANKNAME1 = s[25].Replace("\"", "");

                    stammDebitoren.KUNDENNUMMER = s[34].Replace("\"", "");

                    stammDebitoren.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammDebitoren);
                }
                catch (Exception ex)
                {
                    // If ErrorResult answers "OK", the row is skipped. Any other answer ends the
                    // import and leaves the list unsorted.
                    if (stammDebitoren.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            splitterliste.Clear();

            // Sorting is numeric, so "9000" comes before "10010", and it covers every entry
            // already in ListeStammDebitoren.
            var erg = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = erg.ToList();

        }

        /// <summary>
        /// Same steps as Debitoren, for kreditoren.txt. The range is Neu_Skr_Von_Kreditoren to
        /// Neu_Skr_Bis_Kreditoren, TypKonto is "K" and the target is ListeStammKreditoren. A
        /// refused Error_Multiplizieren answer likewise stops before the sort.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> splitterliste = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i = 0;
            foreach (string[] s in splitterliste)
            {
                i++;
                Personenkonto stammKreditoren = new Personenkonto();
                try
                {
                    // --------------------
                    // Pflichtfelder
                    // --------------------
                    // Konto.ALTKONTO
                    stammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stammKreditoren.AltKonto = s[1].Replace("\"", "");
                    if (Double.TryParse(stammKreditoren.AltKonto, out _))
                        stammKreditoren.AltKonto = Double.Parse(stammKreditoren.AltKonto).ToString();
                    else
                        continue;

                    stammKreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammKreditoren.AltKonto, faktoren.KrWechselAktiv);
                    if (Double.TryParse(stammKreditoren.KONTO, out _))
                    {
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stammKreditoren.KONTO = Convert.ToString(Convert.ToInt64(stammKreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);

                        if (Convert.ToInt64(stammKreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren | Convert.ToInt64(stammKreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (stammKreditoren.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammKreditoren);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else 
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammKreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammKreditoren);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv )
                            continue;
                    }



                    stammKreditoren.KURZBEZ = s[2].Replace("\"", "");
                    stammKreditoren.BEZEICHNUNG = s[2].Replace("\"", "");
                    stammKreditoren.VERDICHTKONTO = s[3].Replace("\"", "");
                    stammKreditoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammKreditoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    if (!string.IsNullOrEmpty(stammKreditoren.VERDICHTKONTO))
                        stammKreditoren.VerdichtungskontoErweitern(Convert.ToInt64(stammKreditoren.VERDICHTKONTO), faktoren);

                    stammKreditoren.USTID = s[5].Replace("\"", "");
                    // From here on the positions are one lower than in debitoren.txt, and there is
                    // no credit limit. The customer number is in column 33, so a row needs at
                    // least 34 fields.
                    stammKreditoren.STEUERNUMMER = s[8].Replace("\"", "");
                    stammKreditoren.PLZ = s[11].Replace("\"", "");
                    stammKreditoren.ORT = s[12].Replace("\"", "");
                    stammKreditoren.STRASSE = s[13].Replace("\"", "");
                    stammKreditoren.TELEFON1 = s[16].Replace("\"", "");
                    stammKreditoren.TELEFAX = s[17].Replace("\"", "");
                    stammKreditoren.EMAIL = s[18].Replace("\"", "");
                    stammKreditoren.IBAN1 = s[22].Replace("\"", "");
                    stammKreditoren.SWIFT1 = s[23].Replace("\"", "");
                    stammKreditoren.BANKNAME1 = s[24].Replace("\"", "");

                    stammKreditoren.KUNDENNUMMER = s[33].Replace("\"", "");

                    stammKreditoren.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammKreditoren);
                }
                catch (Exception ex)
                {
                    if (stammKreditoren.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            splitterliste.Clear();

            var erg = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            thirdPartyProvidersImport.ListeStammKreditoren = erg.ToList();

        }

        /// <summary>
        /// Reads kontenplan.txt into G/L accounts and, where a mapped number contains a dot, into
        /// sub-accounts. Rows whose final number lies above Neu_Skr_Bis_Sachkonten are dropped
        /// without a hint, so personal-range entries of the chart do not become G/L accounts.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> splitterliste = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i = 0;
            foreach (var s in splitterliste)
            {
                i++;
                Sachkonto stammSachkonten = new Sachkonto();
                Unterkonto stammUnterkonten = new Unterkonto();
                try
                {
                    // --------------------
                    // Pflichtfelder
                    // --------------------
                    // Konto.ALTKONTO
                    stammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // This test comes before the account check, so such a row is skipped even when
                    // its account is valid.
                    if (s[2].Replace("\"", "") == "0")
                        continue;

                    stammSachkonten.AltKonto = s[0].Replace("\"", "");

                    if (Double.TryParse(stammSachkonten.AltKonto, out _))
                        stammSachkonten.AltKonto = Double.Parse(stammSachkonten.AltKonto).ToString();
                    else
                        continue;

                    // Handled like the personal accounts: without a chart change, an unmapped
                    // account is marked Abgelehnt and goes to the static G/L hint list; with a
                    // chart change, it is dropped silently.
                    stammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                    if (!Double.TryParse(stammSachkonten.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonten);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }
                    stammSachkonten.KURZBEZ = s[1].Replace("\"", "");
                    stammSachkonten.BEZEICHNUNG = s[1].Replace("\"", "");

                    // A mapped value such as "4400.1" is split at the dot. KONTO becomes "4400",
                    // and UnterkontoSachkontoErmitteln receives "1", the account name and "4400".
                    // The name is then cleared on the G/L account, and parts after a second dot
                    // are ignored.
                    string[] unterkontoaufteilungen = stammSachkonten.KONTO.Split('.');
                    if (unterkontoaufteilungen.Length > 1)
                    {
                        stammSachkonten.KONTO = unterkontoaufteilungen[0];
                        stammUnterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkontoaufteilungen[1], stammSachkonten.BEZEICHNUNG, unterkontoaufteilungen[0]);

                        stammSachkonten.KURZBEZ = "";
                        stammSachkonten.BEZEICHNUNG = "";
                    }

                    // The number is extended before the range test, so the test sees the extended
                    // number. A non-numeric KONTO throws at Convert.ToInt64 below and goes to
                    // ErrorResult.
                    if (Double.TryParse(stammSachkonten.KONTO, out _))
                        stammSachkonten.Sachkonto_Nummern_Erweitern(stammSachkonten, faktoren);

                    if (Convert.ToInt64(stammSachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }

                    stammSachkonten.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonten);

                    // The sub-account is added only after its main account passed the range test,
                    // and only if SATZARTUKTO was set to "UK".
                    if (stammUnterkonten.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonten);
                }
                catch (Exception ex)
                {
                    if (stammSachkonten.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            splitterliste.Clear();
            // If sorting fails, the message is shown and both lists keep their previous order.
            try
            {
                var erg = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = erg.ToList();

                var erg_uk = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = erg_uk.ToList();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Turns the lines of sachkontenblaetter.txt into Buchung records; the filtered journal
        /// rows serve only as a lookup for four listed account values. Rows that fail a check are
        /// dropped or listed as hints, and the rest are reversed and handed to
        /// Buchungen_Einzeln_BSL4. An abort from ErrorResult returns before that call, so then no
        /// postings are handed over.
        /// </summary>
        private void Buchungen(List<string> listeOriginalSachkontenblaetter, List<string> listeOriginalBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> OriginalBuchungen = new List<Buchung>();
            for (int i = 0; i < listeOriginalSachkontenblaetter.Count; i++)
            {
                Buchung buchung = new Buchung();
                Unterkonto uk = new Unterkonto();
                string[] splitterliste;
                try
                {
                    // Each line is parsed on its own with quote handling, so a semicolon inside a
                    // quoted field stays part of that field. The first line is parsed too; the
                    // numeric account check below drops it when its first field is not a number.
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser;

                    StringReader stringreader = new StringReader(listeOriginalSachkontenblaetter[i]);
                    parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringreader);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    splitterliste = parser.ReadFields();
                    parser.Dispose();
                    stringreader.Dispose();
                    stringreader = null;
                }
                catch (Exception)
                {
                    // If the quoted parse throws, the same line is parsed again with quotes
                    // treated as plain text. An exception from this second parse is not caught
                    // here and leaves Buchungen.
                    Microsoft.VisualBasic.FileIO.TextFieldParser parser;

                    StringReader stringreader = new StringReader(listeOriginalSachkontenblaetter[i]);
                    parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringreader);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    splitterliste = parser.ReadFields();
                    parser.Dispose();
                    stringreader.Dispose();
                    stringreader = null;
                }
                try
                {
                    // --------------------
                    // Pflichtfelder
                    // --------------------
                    // Konto.ALTKONTO
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Columns used: 0 account, 1 date, 2 document number, 3 contra account, 7
                    // text, 9 amount, 13 and 14 free fields, 18 posting number. The document
                    // number also becomes BELEGNR2 when ZalvoVo is "addison" in any letter case.
                    buchung.SortNumber = splitterliste[2].Replace("\"", "");
                    if (faktoren.ZalvoVo.ToLower() == "addison")
                        buchung.BELEGNR2 = buchung.SortNumber;
                    buchung.BUCHUNGSKREIS = 0;

                    buchung.Buchungssatznummer = splitterliste[18].Replace("\"", "");
                    buchung.AltKonto = splitterliste[0].Replace("\"", "");
                    //So werden keine Skontos als eigene Kontoart übernommen
                    if (buchung.AltKonto == "1400" || buchung.AltKonto == "1401" || buchung.AltKonto == "1600" || buchung.AltKonto == "1601")
                    {
                        // For these four raw account values, the first journal row whose column 39
                        // equals this row's posting number supplies the account from its column 4.
                        // Without a match, the account stays as read. Only the account side is
                        // replaced, never the contra account.
                        for (int m = 0; m < listeOriginalBuchungen.Count; m++)
                        {
                            if (buchung.Buchungssatznummer == listeOriginalBuchungen[m].Split(';').ElementAt(39).Replace("\"", ""))
                            {
                                buchung.AltKonto = listeOriginalBuchungen[m].Split(';').ElementAt(4).Replace("\"", "");
                                break;
                            }
                        }
                    }
                    // Normalising through double drops leading zeros; a non-numeric account drops
                    // the row without a hint.
                    if (Double.TryParse(buchung.AltKonto, out _))
                        buchung.AltKonto = Double.Parse(buchung.AltKonto).ToString();
                    else
                        continue;

                    bool primanoteSkip = false;
                    if (Double.TryParse(buchung.AltKonto, out _))
                        primanoteSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    else
                        primanoteSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                    // Accounts for which SkipKonto_Check returns true are dropped silently, before
                    // any mapping.
                    if (primanoteSkip)
                        continue;

                    // Ermitteln_Konto and Ermitteln_Gegenkonto share the same Unterkonto instance
                    // uk. A rejected account or contra account puts the posting on the static hint
                    // list and skips it.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // A non-numeric contra account drops the row silently, unlike a rejected one.
                    buchung.AltGegenkonto = splitterliste[3].Replace("\"", "");
                    if (Double.TryParse(buchung.AltGegenkonto, out _))
                        buchung.AltGegenkonto = Double.Parse(buchung.AltGegenkonto).ToString();
                    else
                        continue;

                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    buchung.BELEGDATUM = splitterliste[1].Replace("\"", "");
                    // The date in column 1 is converted with the current culture; an unparsable
                    // date throws and goes to ErrorResult.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    // The amount is also parsed with the current culture, and rows with amount 0
                    // are dropped.
                    buchung.BETRAG = Convert.ToDouble(splitterliste[9].Replace("\"", ""));
                    if (buchung.BETRAG == 0)
                        continue;


                    buchung.BU_FREIESFELD1 = splitterliste[14].Replace("\"", "");
                    // A "0" in column 14 is stored as an empty free field.
                    if (buchung.BU_FREIESFELD1 == "0")
                        buchung.BU_FREIESFELD1 = "";

                    buchung.BU_FREIESFELD2 = splitterliste[13].Replace("\"", "");


                    buchung.BELEGNR = splitterliste[2].Replace("\"", "");
                    // A semicolon kept inside a quoted text field is turned into a hyphen.
                    buchung.BUCHUNGSTEXT = splitterliste[7].Replace("\"", "").Replace(";", "-"); 
                    buchung.BUCHUNGSDATUMTAG = splitterliste[1].Replace("\"", ""); 
                    // Month and year are the calendar values of the posting date. A posting in
                    // March gives WjMonat 3 and KaldenderJahrMonat "3", whatever month the fiscal
                    // year starts in.
                    buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;
                    buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG)).Month.ToString();
                    buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG)).Year.ToString();

                    // The account types are derived from the old account numbers, not the mapped
                    // ones.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    // Each side is compared with the balance-carried-forward accounts for G/L,
                    // debtors and creditors, in turn. Any match gives key "7" and copies the
                    // amount to BetragSaldovortrag; all three branches do the same. Otherwise the
                    // key is "4".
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
                    else
                        buchung.BUCHUNGSSL = "4";

                    OriginalBuchungen.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // The list is reversed before hand-over, so the last accepted line of the file comes
            // first.
            OriginalBuchungen.Reverse();
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(OriginalBuchungen, faktoren);
        }

        #endregion

    }
}
