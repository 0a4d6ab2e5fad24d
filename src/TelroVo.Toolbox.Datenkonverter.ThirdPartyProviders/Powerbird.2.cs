/*
 * Reads one client's semicolon-separated CSV exports from a folder tree and turns them into the
 * converter's client record, master data, postings and balance records. CanConvert recognises a
 * folder by three required file names. MandantenstammAusWirtschaftsjahr builds a single client
 * record from the company file, the period file, the chart of accounts and the customer and
 * supplier files before any import. DatenEinlesen then finds each file under faktoren.Path_Import
 * and calls one reader per file, and each reader appends to the lists of the
 * ThirdPartyProvidersImport it is given. The readers share Dict_Beschriftungen: the account
 * readers fill it and Saldenliste reads it, so the call order in DatenEinlesen matters.
 */
#pragma warning disable cs0414,cs0219

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.IO;
    using System.Text;
    using System.Collections.Generic;
    using System.Windows.Forms;
    using TelroVo.Toolbox.Common.Parameter;
    using System.Linq;

    #pragma warning disable cs0649
    /// <summary>
    /// Implements IThirdPartyProvider. Apart from a few settable properties, the interface members
    /// return constants, so the import options they answer cannot be changed through an instance.
    /// The work is done by the two public entry points, MandantenstammAusWirtschaftsjahr and
    /// DatenEinlesen.
    /// </summary>
    class Powerbird : IThirdPartyProvider
    {

        /// <summary>
        /// Settable flag that starts as true. The only other writable members are Automatically,
        /// Buchungskreisverwaltung and encoding.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Maps a converted account number (KONTO text) to its short label. Only the first label
        /// stored for a key is kept. Nothing in this class clears it, so entries build up across
        /// every DatenEinlesen call on the same instance.
        /// </summary>
        Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        #region IThirdPartyProvider-Implementierung

        public string Aufbereitungsart => "BSL 4";

        public bool   Automatically    { get; set; }

        /// <summary>
        /// Settable, but no reader here consults it. Buchungen_Saldenliste writes booking circle 0
        /// on every posting it creates.
        /// </summary>
        public bool   Buchungskreisverwaltung
        {
            get;
            set;
        }

        public bool   Controlling_Verwaltung => false;

        public bool   Steuerschluessel_Verwaltung => false;

        public bool   chk_Anlagenbuchhaltung_Enabled => false;

        public bool   chk_Anlagenbuchhaltung_Checked => false;


        /// <summary>
        /// The posting, customer, accounting, supplier, general ledger and balance list options are
        /// both enabled and preselected.
        /// </summary>
        public bool   chk_Buchungen_Enabled => true;

        public bool   chk_Buchungen_Checked => true;

        public bool   chk_Debitoren_Enabled => true;

        public bool   chk_Debitoren_Checked => true;

        public bool   chk_Finanzbuchhaltung_Enabled => true;

        public bool   chk_Finanzbuchhaltung_Checked => true;

        public bool   chk_Kreditoren_Enabled => true;

        public bool   chk_Kreditoren_Checked => true;

        /// <summary>
        /// The client option is preselected but cannot be changed. Open-item lists, like asset
        /// accounting, are neither offered nor selected.
        /// </summary>
        public bool   chk_Mandant_Enabled => false;

        public bool   chk_Mandant_Checked => true;

        public bool   chk_OpListen_Enabled => false;

        public bool   chk_OpListen_Checked => false;
        

        public bool   chk_Sachkonten_Enabled => true;

        public bool   chk_Sachkonten_Checked => true;

        public bool   chk_SaldenListen_Enabled => true;

        public bool   chk_SaldenListen_Checked => true;

        public bool   Dokumente_Aufbereiten => false;

        public bool   FreieFelder => false;

        /// <summary>
        /// Documents and free fields are not processed, while skipKonten_Standard answers true.
        /// </summary>
        public bool   skipKonten_Standard => true;

        /// <summary>
        /// All prefix options are switched off, and both prefix values are 0.
        /// </summary>
        public bool   Praefix_Freischalten => false;

        public bool   Praefix_Chk_Ersetzen_Checked => false;

        public bool   Praefix_Chk_Voranstellen_Checked => false;

        public bool   Praefix_Chk_Ersetzen_Enabled => false;

        public bool   Praefix_Chk_Voranstellen_Enabled => false;

        public int    Praefix_Txt_Debitoren_Value => 0;

        public int    Praefix_Txt_Kreditoren_Value => 0;
         
        /// <summary>
        /// The class does not override ToString, so this returns the full type name. Callers take
        /// the part after the last '.' to get the bare class name.
        /// </summary>
        public string NameDerKlasse => ToString();
         
        /// <summary>
        /// Every file read in this class passes this encoding, which defaults to code page 1252.
        /// Setting a different value changes how all CSV files are decoded, including the umlaut in
        /// the "saldenvorträge" label match.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Returns true only when the given paths include all three of elosk.csv, elopj.csv and
        /// elfda.csv. The check compares file names only, after lowercasing, so "D:\x\ELFDA.CSV"
        /// counts as elfda.csv. Directories, extra files and repeated names make no difference. An
        /// empty sequence yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string sachkonten = @"elosk.csv";
            string buchungen = @"elopj.csv";
            string firmendaten = @"elfda.csv";

            bool b_sachkonten      = false;
            bool b_buchungen       = false;
            bool b_firmendaten     = false;


            foreach (string s in FremdanbieterInfos)
            {
                FileInfo fi  = new FileInfo(s);
                string   str = fi.Name.ToLower();

                if (@firmendaten.Equals(str))       b_firmendaten     = true;
                if (@buchungen.Equals(str))         b_buchungen       = true;
                if (@sachkonten.Equals(str))        b_sachkonten      = true;
            }

            return b_buchungen && b_sachkonten && b_firmendaten;

        }

        public List<string> EmbeddedProvider()
        {
            return new List<string> { "Powerbird" };

        }

        /// <summary>
        /// Returns true only when ProviderName exactly equals, case-sensitively, the single name
        /// listed by EmbeddedProvider.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool IsEmbeddedProvider = false;

            EmbeddedProvider();
            foreach (string s in EmbeddedProvider())
            {
                if (s == ProviderName)
                {
                    IsEmbeddedProvider = true;
                    break;
                }
            }

            return IsEmbeddedProvider;
        }

        /// <summary>
        /// Builds the client record for the folder PathZeitraum and returns it in a list. On the
        /// error paths the list holds one entry with an empty Mandantennummer, or nothing at all.
        /// Every step writes into the same mandantenstamm instance, and that instance is the only
        /// thing ever added to the list.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            
            // The period file. Its first line supplies the fiscal year, start date and end date at
            // fields 1 to 3.
            string archive_name = @"ELOPE.CSV";

            List<string> Zeilen = new List<string>();
            List<string> csvFile = new List<string>();

            // This single instance collects the company data, the account parameters, the account
            // lengths and the status in Result.
            Mandantenstamm mandantenstamm = new Mandantenstamm();//neue Instanz von Mandantenstamm
           
            //Die Erkennung von Bestimmten DateienInhalten und das ausschließen der ProgrammAnteile innerhalb desKennzeichens kann bei NICHT "automatisch" unterbleiben
            if (ErkennungArt == "manuell")
            {
                // Manual detection verifies the folder's files and writes the outcome into
                // mandantenstamm.Result.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);//Prüfen Dateien sind vorhanden und von Art
            }
            else
            {
                // Any other ErkennungArt skips the file check and treats the folder as valid.
                mandantenstamm.Result = true;
            }

            

            if (mandantenstamm.Result == false)
            {

                // Compares the dialog result by its enum name. On OK the method returns one
                // placeholder entry with an empty client number. On any other answer it falls
                // through to the length and saved-record steps at the end and returns an empty
                // list.
                if (analyse.ErrorResult(ProviderName).ToString() == System.Windows.Forms.DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(mandantenstamm);
                    return ListeMandantenstamm;
                }
            }
            else
            {

                //Prüft ob mehr wie 1 Wirtschaftsjahr im aktuellen Ordner gefunden wurden
                List<string> liste_check = new List<string>();
                // The pattern is searched recursively. Finding more than one company file means
                // PathZeitraum spans several fiscal years.
                liste_check = Directory.EnumerateFiles($"{PathZeitraum}", "elfda.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (liste_check.Count > 1) // bei mehr als einer gefundenen
                {
                    // Reports the number of years found and the bare class name through
                    // Error_AnzahlJahre_Result. The method then returns the placeholder entry with
                    // Result set to false.
                    string Info_Error_MultipleYears = mandantenstamm.Error_AnzahlJahre_Result(liste_check.Count, NameDerKlasse.Split('.').Last()).ToString();

                    liste_check.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    ListeMandantenstamm.Add(mandantenstamm);

                    return ListeMandantenstamm;
                }

                #region Bearbeitung Archiv_1

                String file_Path = string.Empty;

                // in den Ordner gehen in dem ELFDA.csv liegt, egal wie die Unterverzeichnisse heißen
                try
                {
                    // Because of the check above, at most one company file reaches this loop. With
                    // none, the loop is skipped and the list stays empty, but the account sections
                    // below still run on mandantenstamm.
                    foreach (string archive in Directory.EnumerateFiles($"{PathZeitraum}", "ELFDA.csv", SearchOption.AllDirectories))
                    {
                        FileInfo fi_1         = new FileInfo(archive);
                        string str            = fi_1.Name.ToLower();
                        file_Path             = fi_1.FullName;
                        get_Foldername_from_Path(fi_1.Directory.ToString());

                        try
                        {
                            // Reads the company file and, from the same directory, ELOPE.CSV. If
                            // ELOPE.CSV is missing or a line is too short, the inner catch shows a
                            // message box and no entry is added for that file.
                            csvFile = File.ReadAllLines($"{file_Path}", encoding).ToList();

                            Zeilen = File.ReadAllLines(Path.Combine(fi_1.DirectoryName, archive_name), encoding).ToList();

                            // Every line of the company data file overwrites the same instance,
                            // which is added to the list once.
                            for (int i = 0; i <= csvFile.Count - 1; i++)
                            {
                                // Quotes are stripped field by field. Field 1 is used both as the
                                // name and as the short name. Fields 3 to 8 are the address and
                                // phone data, 12 is the VAT ID, 17 the client number and 18 the
                                // tax number. A line with fewer than 19 fields throws.
                                string[] Felder_MandantenStamm = csvFile[i].Split(';');
                                mandantenstamm.Name1         = Felder_MandantenStamm[1].Replace("\"", "");

                                mandantenstamm.Kurzbezeichnung = Felder_MandantenStamm[1].Replace("\"", ""); 

                                // The first line of ELOPE.CSV is split again for each company
                                // line, so every line gets the same year bounds.
                                mandantenstamm.Jahr = $"{Zeilen[0].Split(';').ElementAt(1)}";
                                mandantenstamm.WjBeginn = $"{Zeilen[0].Split(';').ElementAt(2)}";
                                // The fixed Substring positions assume the layout dd.mm.yyyy. For
                                // example "01.04.2023" gives day "01", month "04" and year "2023".
                                // A shorter value throws and ends processing of this file through
                                // the catch.
                                mandantenstamm.WjBeginnTag = mandantenstamm.WjBeginn.Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = mandantenstamm.WjBeginn.Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = mandantenstamm.WjBeginn.Substring(6, 4);

                                mandantenstamm.WjEnde = $"{Zeilen[0].Split(';').ElementAt(3)}";
                                mandantenstamm.WjEndeTag = mandantenstamm.WjEnde.Substring(0, 2);
                                mandantenstamm.WjEndeMonat = mandantenstamm.WjEnde.Substring(3, 2);
                                mandantenstamm.WjEndeJahr = mandantenstamm.WjEnde.Substring(6, 4);

                                mandantenstamm.Strasse = Felder_MandantenStamm[3].Replace("\"", "");
                                mandantenstamm.EuLand = Felder_MandantenStamm[4].Replace("\"", "");
                                mandantenstamm.Plz = Felder_MandantenStamm[5].Replace("\"", "");
                                mandantenstamm.Ort = Felder_MandantenStamm[6].Replace("\"", "");
                                mandantenstamm.Telefon1 = Felder_MandantenStamm[7].Replace("\"", "");
                                mandantenstamm.Fax = Felder_MandantenStamm[8].Replace("\"", "");
                                mandantenstamm.UstID = Felder_MandantenStamm[12].Replace("\"", "");
                                mandantenstamm.Mandantennummer = Felder_MandantenStamm[17].Replace("\"", "");

                                mandantenstamm.SteuerNummer = Felder_MandantenStamm[18].Replace("\"","");
                                // Stores the folder that holds the company file, not the file path
                                // itself.
                                mandantenstamm.PathOriginalFibu = fi_1.DirectoryName;

                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last<string>();
                                // Keeps the shared instance from being added a second time on
                                // later lines of the company file.
                                if (!ListeMandantenstamm.Contains(mandantenstamm)) { ListeMandantenstamm.Add(mandantenstamm); }
                            }
                        }
                        catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); }
                    }
                }
                catch (Exception exc) { MessageBox.Show(exc.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); }
                #endregion

                #region Saldenvortragskonten_einlesen
                // This section derives account parameters and account lengths. Any exception in it
                // is swallowed by the empty catch, which skips everything after the failing step,
                // including the Result check below.
                try
                {

                    List<string> liste_Path  = new List<string>();

                    List<string> lines       = new List<string>();

                    List<string> liste_Path_Debitoren   = new List<string>();
                    List<string> lines_Deb              = new List<string>();
                    List<string> liste_Path_Kreditoren  = new List<string>();
                    List<string> lines_Kred             = new List<string>();
                    List<int> Liste_SaldografieLaengeGesamt = new List<int>();
                    List<int> Liste_Laenge_Personenkonten_0 = new List<int>();
                    List<int> Liste_Laenge_Personenkonten_1 = new List<int>();

                    // Only the first elosk.csv found is read at the next step.
                    liste_Path = Directory.EnumerateFiles($"{PathZeitraum}", "elosk.csv".ToLower(), SearchOption.AllDirectories).ToList();


                    if (liste_Path.Count > 0)
                    {

                        // In the chart of accounts, the label is the third field and the account
                        // number the first.
                        int indexkeyword = 2; //Wert für Index des 3. Feldes um BezeichnungsFeld festzulegen
                        int indexValue = 0; //Wert für Index des 1. Feldes um nach KontoValues zu greifen

                        string skrKonto_Bank             = string.Empty;
                        string skrKonto_Forderungen      = string.Empty;
                        string skrKonto_Geldtransit      = string.Empty;
                        string skrKonto_Kasse            = string.Empty;
                        string skrKonto_Kapital          = string.Empty;
                        string skrKonto_Saldenvortraege  = string.Empty;
                        string skrKonto_Verbindlichkeiten = string.Empty;

                        lines = File.ReadAllLines(liste_Path[0], encoding).ToList();

                        // Each of the seven scans takes the first line whose lowercased label
                        // starts with the given prefix. The number is reduced to its integer form,
                        // so "00001200" becomes "1200". If no label matches, the value stays
                        // empty. A non-numeric number, or a line with fewer than three fields,
                        // throws and ends the whole section before SkrParameter runs.
                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("bank") == true)
                            {
                                skrKonto_Bank = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Bank = Convert.ToString(Convert.ToInt64(skrKonto_Bank));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("forderungen aus") == true)
                            {
                                skrKonto_Forderungen = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Forderungen = Convert.ToString(Convert.ToInt64(skrKonto_Forderungen));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("geldtransit") == true)
                            {
                                skrKonto_Geldtransit = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Geldtransit = Convert.ToString(Convert.ToInt64(skrKonto_Geldtransit));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("kasse") == true)
                            {
                                skrKonto_Kasse = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Kasse = Convert.ToString(Convert.ToInt64(skrKonto_Kasse));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("edv") == true)
                            {
                                skrKonto_Kapital = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Kapital = Convert.ToString(Convert.ToInt64(skrKonto_Kapital));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            // The prefix includes a comma and an umlaut, so it matches only when
                            // the file is decoded with an encoding that yields "ä".
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("saldenvorträge, sachkonten") == true)
                            {
                                skrKonto_Saldenvortraege = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Saldenvortraege = Convert.ToString(Convert.ToInt64(skrKonto_Saldenvortraege));
                                break;
                            }
                        }

                        for (int zh = 0; zh < lines.Count; zh++)
                        {
                            string ContentBezeichnungsFeld = lines[zh].Split(';').ElementAt(indexkeyword).Replace("\"", string.Empty);
                            if (ContentBezeichnungsFeld.ToLower().StartsWith("verbindlichkeiten aus") == true)
                            {
                                skrKonto_Verbindlichkeiten = lines[zh].Split(';').ElementAt(indexValue).Replace("\"", string.Empty);
                                skrKonto_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(skrKonto_Verbindlichkeiten));
                                break;
                            }
                        }

                        // Passes the seven account numbers to SkrParameter. Any account whose
                        // label was not found is passed as an empty string.
                        mandantenstamm.SkrParameter(mandantenstamm,
                            skrKonto_Bank,
                            skrKonto_Forderungen,
                            skrKonto_Geldtransit,
                            skrKonto_Kasse,
                            skrKonto_Kapital,
                            skrKonto_Saldenvortraege,
                            skrKonto_Verbindlichkeiten);



                    }

                    //Personenkonto
                    liste_Path_Debitoren  = Directory.EnumerateFiles($"{PathZeitraum}", "elkun.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    // For each line of the first elkun.csv found, the length of the account number
                    // field is recorded. A numeric value is re-rendered first to drop leading
                    // zeros, so "010001" becomes 10001 with length 5. A non-numeric value such as
                    // a header keeps the length of its raw text.
                    if (liste_Path_Debitoren.Count > 0)
                    {
                        lines_Deb = File.ReadAllLines(liste_Path_Debitoren[0], encoding).ToList();

                        for (int dd = 0; dd < lines_Deb.Count; dd++)
                        {
                            string Laenge_Saldografie_Zufallsdata = lines_Deb[dd].Split(';').ElementAt(0).Replace("\"", string.Empty);

                            if (Double.TryParse(Laenge_Saldografie_Zufallsdata, out double num))
                            {
                                Laenge_Saldografie_Zufallsdata = num.ToString();
                            }

                            Liste_SaldografieLaengeGesamt.Add(Laenge_Saldografie_Zufallsdata.Length);
                            Liste_Laenge_Personenkonten_0.Add(Laenge_Saldografie_Zufallsdata.Length);
                        }


                    }

                    // The same length collection for the first ellif.csv found. Supplier lengths
                    // go to the second list, and both kinds also go to the combined list.
                    liste_Path_Kreditoren = Directory.EnumerateFiles($"{PathZeitraum}", "ellif.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (liste_Path_Kreditoren.Count > 0)
                    {
                        lines_Kred = File.ReadAllLines(liste_Path_Kreditoren[0], encoding).ToList();

                        for (int kd = 0; kd < lines_Kred.Count; kd++)
                        {
                            string Laenge_Saldografie_Zufallsdata = lines_Kred[kd].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            if (Double.TryParse(Laenge_Saldografie_Zufallsdata, out double num))
                            {
                                Laenge_Saldografie_Zufallsdata = num.ToString();
                            }
                            Liste_SaldografieLaengeGesamt.Add(Laenge_Saldografie_Zufallsdata.Length);
                            Liste_Laenge_Personenkonten_1.Add(Laenge_Saldografie_Zufallsdata.Length);
                        }

                    }

                    // Receives the customer lengths, the supplier lengths and the combined
                    // lengths. An empty list means the matching file was not found.
                    mandantenstamm.Personen_Laengen(mandantenstamm, Liste_Laenge_Personenkonten_0, Liste_Laenge_Personenkonten_1, Liste_SaldografieLaengeGesamt);

                   
                    // Result was true on entry to this branch, so a false here comes from the
                    // mandantenstamm members used since then. The method returns the placeholder
                    // entry with an empty client number.
                    if (mandantenstamm.Result == false)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        ListeMandantenstamm.Add(mandantenstamm);
                        return ListeMandantenstamm;

                    }

                    liste_Path_Kreditoren.Clear();
                    lines_Kred.Clear();
                    liste_Path_Debitoren.Clear();
                    lines_Deb.Clear();
                    Liste_SaldografieLaengeGesamt.Clear();
                    liste_Path.Clear();
                    lines.Clear();

                }
                catch (Exception)
                {
                }
                #endregion

            }

            // Runs on every path that reaches it, including the non-OK dialog path. Each length
            // property that holds a value is marked as determined.
            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten)) { mandantenstamm.Art_Laenge_Sachkonten = "ermittelt"; }

            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten)) { mandantenstamm.Art_Laenge_Personenkonten = "ermittelt"; }

            #region Warnung_gespeicherterDatensatz
            // Searches recursively for dtb_mandant2.csv. If any copies are found, their paths are
            // handed to MandantenstammGespeichert together with the record.
            var files = Directory.EnumerateFiles($"{PathZeitraum}", "dtb_mandant2.csv", SearchOption.AllDirectories).ToList(); //enum

            if (files.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, files);
            }
            #endregion


            return ListeMandantenstamm;
        }

        /// <summary>
        /// Returns the text after the last backslash, so "C:\Daten\2023" gives "2023". An empty
        /// input, a path without a backslash, or a backslash only at position 0 all give "".
        /// Forward slashes are not treated as separators.
        /// </summary>
        private static string get_Foldername_from_Path(string sPath)
        {
            if (sPath == "") { return ""; }
            string Foldername = "";

            int PosAt = sPath.LastIndexOf("\\");
            if (PosAt > 0)
            {
                Foldername = sPath.Substring(PosAt + 1);
            }
            Foldername.Trim();
            return Foldername;
        }

        /// <summary>
        /// Scans Path_Import recursively for CSV files and keeps a path only when the matching
        /// faktoren flag is set. If a name occurs in several subfolders, the last one enumerated
        /// wins. The master-data readers run first, so Dict_Beschriftungen is filled before
        /// Saldenliste looks up labels.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string path_Sachkonten      = string.Empty;
            string path_Debitoren       = string.Empty;
            string path_Kreditoren      = string.Empty;
            string path_Buchung = string.Empty;
            string path_Saldenliste     = string.Empty;

            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo fi  = new FileInfo(file);
                string   str = fi.Name.ToLower();
                if (str.Equals( @"elosk.csv" ) && faktoren.Chk_Sachkonten ) { path_Sachkonten = fi.FullName; }

                if (str.Equals( @"elkun.csv" ) && faktoren.Chk_Debitoren ) { path_Debitoren = fi.FullName; }

                if (str.Equals( @"ellif.csv" ) && faktoren.Chk_Kreditoren ) { path_Kreditoren = fi.FullName; }

                if (str.Equals( @"eljkt.csv" ) && faktoren.Chk_Saldenlisten ) { path_Saldenliste = fi.FullName; }

                if (str.Equals( @"elopj.csv" ) && faktoren.Chk_Buchungen ) { path_Buchung = fi.FullName; }

            }


            if (!string.IsNullOrEmpty(path_Sachkonten))                       {  Sachkonten(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }
            if (!string.IsNullOrEmpty(path_Debitoren))                        {       Debitoren(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }
            if (!string.IsNullOrEmpty(path_Kreditoren))                       {      Kreditoren(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }
            // Aufbereitung_Buchungssatz chooses the posting source. With 0, postings are read one
            // by one from elopj.csv. With 1, they are built from the balance list. Any other value
            // imports no postings. Mode 1 also needs Chk_Saldenlisten, because path_Saldenliste is
            // only set when that flag is on.
            if (faktoren.Aufbereitung_Buchungssatz == 0 && !string.IsNullOrEmpty(path_Buchung))    {         Buchungen(path_Buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }
            if (faktoren.Aufbereitung_Buchungssatz == 1 && !string.IsNullOrEmpty(path_Saldenliste)) { Buchungen_Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }


            // Balance records are read whenever the balance list was found, whatever the posting
            // mode.
            if (!string.IsNullOrEmpty(path_Saldenliste))                      {       Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);  }

        }

        /// <summary>
        /// Turns each row of the customer file into a Personenkonto with type "D" and appends it to
        /// ListeStammDebitoren. Rows with an unusable number go to the hint list or are dropped. An
        /// error or range dialog answered with anything but OK abandons the remaining rows.
        /// </summary>
        void Debitoren( string     path
                      , Faktoren   faktoren
                      , Kontenrahmen kontenrahmen_Alt
                      , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Faktoren.PrepareData returns the file as field arrays split on ';' and decoded with
            // this class's encoding.
            List<string[]> Liste_Debitoren = Faktoren.PrepareData(path, new string[] { ";" },encoding);
            int DatenSatz = 0;

            foreach (string[] Felder_Deb in Liste_Debitoren)
            {
                Personenkonto Stamm_Debitoren = new Personenkonto();
                // The counter is incremented before the try, so it is 1-based and also counts rows
                // that are later skipped. ErrorResult reports it as the row number.
                DatenSatz++;

                try
                {
                    Stamm_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stamm_Debitoren.MANDANT          = faktoren.Mandant_Nummer_Neu;

                    Stamm_Debitoren.AltKonto       = Felder_Deb[0].Replace("\"", "");


                    // A numeric old number is re-rendered to drop leading zeros, so "010001"
                    // becomes "10001" before conversion.
                    if (Double.TryParse(Stamm_Debitoren.AltKonto, out double num))
                    {
                        Stamm_Debitoren.AltKonto = num.ToString();
                    }

                    // When the converted number is not numeric, the row is flagged Abgelehnt and
                    // put on the static hint list of ThirdPartyProvidersImport, but only if
                    // KrWechselAktiv is off. With KrWechselAktiv on, the row is dropped silently.
                    Stamm_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Stamm_Debitoren.AltKonto, faktoren.KrWechselAktiv);

                    if (!Double.TryParse(Stamm_Debitoren.KONTO, out num))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stamm_Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stamm_Debitoren);
                            continue;
                        }
                        continue;
                    }

                    // Multiplies only for factors above 1. For example, 10001 with factor 10
                    // becomes "100010".
                    if (faktoren.Multiplikator_Personenkonten > 1)
                        Stamm_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Stamm_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);

             


                    // Convert.ToInt64 here also enforces an integral KONTO; a value such as "1.5"
                    // throws and goes to ErrorResult. Outside the debtor range, OK from
                    // Error_Multiplizieren puts the row on the hint list, and any other answer
                    // returns. Returning skips the sort at the end of the method.
                    if (Convert.ToInt64(Stamm_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(Stamm_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (Stamm_Debitoren.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stamm_Debitoren);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // Field 2 fills both the short label and the name. Fields 3 and 4 are the
                    // second and third name lines, 5 the street, 6 the country, 7 the postcode and
                    // 8 the city.
                    Stamm_Debitoren.KURZBEZ     = Felder_Deb[2].Replace("\"", "");
                    Stamm_Debitoren.BEZEICHNUNG = Felder_Deb[2].Replace("\"", "");

                    Stamm_Debitoren.BEZEICHNUNG2 = Felder_Deb[3].Replace("\"", "");
                    Stamm_Debitoren.BEZEICHNUNG3 = Felder_Deb[4].Replace("\"", "");

                    Stamm_Debitoren.STRASSE = Felder_Deb[5].Replace("\"", "");
                    Stamm_Debitoren.LAND    = Felder_Deb[6].Replace("\"", "");
                    // A two-letter country value is also stored as LandIsoCode, and "DE" is
                    // shortened to "D" in LAND. Other two-letter codes such as "AT" stay unchanged
                    // in LAND. Longer values leave LandIsoCode unset.
                    if (Felder_Deb[6].Replace("\"", "").Length == 2)
                    {
                        Stamm_Debitoren.LAND = Stamm_Debitoren.LAND.Replace("DE", "D");
                        Stamm_Debitoren.LandIsoCode = Felder_Deb[6].Replace("\"", "");
                    }
                    Stamm_Debitoren.PLZ  = Felder_Deb[7].Replace("\"", "");
                    Stamm_Debitoren.ORT  = Felder_Deb[8].Replace("\"", "");
                    Stamm_Debitoren.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Stamm_Debitoren);


                    // The key is the final KONTO after multiplication. Saldenliste can find a
                    // label only if it produces the same text.
                    if (!Dict_Beschriftungen.ContainsKey(Stamm_Debitoren.KONTO))
                        Dict_Beschriftungen.Add(Stamm_Debitoren.KONTO, Stamm_Debitoren.KURZBEZ);

                }
                catch (Exception ex)
                {
                    // OK continues with the next row. Any other answer leaves the method and skips
                    // the sort.
                    if (Stamm_Debitoren.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Debitoren.Clear();

            // Re-sorts the whole ListeStammDebitoren, including entries added before this call, by
            // numeric account. Every KONTO added by this method has already passed Convert.ToInt64
            // at the range check.
            var SortList_Debitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64((StammDebitoren.KONTO)));
            thirdPartyProvidersImport.ListeStammDebitoren = SortList_Debitoren.ToList();
        }

        /// <summary>
        /// Works the same way as Debitoren for the supplier file. It uses the creditor range
        /// Neu_Skr_Von/Bis_Kreditoren, marks rows with type "K" and fills ListeStammKreditoren.
        /// </summary>
        void Kreditoren(string path
                        , Faktoren faktoren
                        , Kontenrahmen kontenrahmen_Alt
                        , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Kreditoren =  Faktoren.PrepareData(path, new string[] { ";" }, encoding);


            int DatenSatz = 0;

            foreach (string[] Felder_Cre in Liste_Kreditoren)
            {
                Personenkonto Stamm_Kreditoren = new Personenkonto();
                DatenSatz++;

                try
                {
                    Stamm_Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stamm_Kreditoren.MANDANT          = faktoren.Mandant_Nummer_Neu;

                    Stamm_Kreditoren.AltKonto       = Felder_Cre[0].Replace("\"", "");

                    if (Double.TryParse(Stamm_Kreditoren.AltKonto, out double num))
                    {
                        Stamm_Kreditoren.AltKonto = num.ToString();
                    }

                    Stamm_Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Stamm_Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    // Unconvertible numbers follow the same rule as for customers: hint list when
                    // KrWechselAktiv is off, silent skip when it is on.
                    if (!Double.TryParse(Stamm_Kreditoren.KONTO, out num))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stamm_Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stamm_Kreditoren);
                            continue;
                        }

                        continue;
                    }

                    if (faktoren.Multiplikator_Personenkonten > 1)
                        Stamm_Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(Stamm_Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);



                    // Outside the creditor range, OK from the dialog sends the row to the hint
                    // list, and any other answer abandons the rest of the file unsorted.
                    if (Convert.ToInt64(Stamm_Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                        Convert.ToInt64(Stamm_Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (Stamm_Kreditoren.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stamm_Kreditoren);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    Stamm_Kreditoren.KURZBEZ        = Felder_Cre[2].Replace("\"", "");
                    Stamm_Kreditoren.BEZEICHNUNG    = Felder_Cre[2].Replace("\"", "");

                    Stamm_Kreditoren.BEZEICHNUNG2   = Felder_Cre[3].Replace("\"", "");
                    Stamm_Kreditoren.BEZEICHNUNG3   = Felder_Cre[4].Replace("\"", "");

                    Stamm_Kreditoren.STRASSE        = Felder_Cre[5].Replace("\"", "");
                    Stamm_Kreditoren.LAND           = Felder_Cre[6].Replace("\"", "");
                    // Same country handling as for customers: "DE" becomes "D" in LAND, and every
                    // two-letter value is copied to LandIsoCode.
                    if (Felder_Cre[6].Replace("\"", "").Length == 2)
                    {
                        Stamm_Kreditoren.LAND = Stamm_Kreditoren.LAND.Replace("DE", "D");
                        Stamm_Kreditoren.LandIsoCode = Felder_Cre[6].Replace("\"", "");
                    }
                    Stamm_Kreditoren.PLZ            = Felder_Cre[7].Replace("\"", "");
                    Stamm_Kreditoren.ORT            = Felder_Cre[8].Replace("\"", "");
                    Stamm_Kreditoren.TypKonto       = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Stamm_Kreditoren);

                    if (!Dict_Beschriftungen.ContainsKey(Stamm_Kreditoren.KONTO))
                        Dict_Beschriftungen.Add(Stamm_Kreditoren.KONTO, Stamm_Kreditoren.KURZBEZ);

                }
                catch (Exception ex)
                {
                    if (Stamm_Kreditoren.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Kreditoren.Clear();

            // Sorts the complete supplier list by numeric account. It is reached only when no
            // dialog ended the method early.
            var SortList_Kreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64((StammKreditoren.KONTO)));

            thirdPartyProvidersImport.ListeStammKreditoren = SortList_Kreditoren.ToList();

        }

        /// <summary>
        /// Turns each chart-of-accounts row into a Sachkonto with type "S", and builds a
        /// sub-account when the converted number has a '.' part. Accounts above
        /// Neu_Skr_Bis_Sachkonten are left out. Unconvertible numbers follow the same hint-list
        /// rule as the personal accounts.
        /// </summary>
        void Sachkonten( string path
                         , Faktoren faktoren
                         , Kontenrahmen kontenrahmen_Alt
                         , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Sachkonten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            
            int DatenSatz = 0;

            foreach (string[] Felder_Sach in Liste_Sachkonten)
            {
                Sachkonto    Stamm_Sachkonten    = new Sachkonto();
                DatenSatz++;
                // A fresh sub-account is created for every row, but it is stored only when it ends
                // up marked "UK".
                Unterkonto   Stamm_Unterkonten   = new Unterkonto();

                try
                {
                    Stamm_Sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stamm_Sachkonten.MANDANT          = faktoren.Mandant_Nummer_Neu;

                    Stamm_Sachkonten.AltKonto       = Felder_Sach[0].Replace("\"", "");

                    if (Double.TryParse(Stamm_Sachkonten.AltKonto, out double num))
                    {
                        Stamm_Sachkonten.AltKonto = num.ToString();
                    }

                    Stamm_Sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Stamm_Sachkonten.AltKonto, faktoren.KrWechselAktiv);

                    if (!Double.TryParse(Stamm_Sachkonten.KONTO, out num))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stamm_Sachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Stamm_Sachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }


                    Stamm_Sachkonten.KURZBEZ     = Felder_Sach[2].Replace("\"", "");
                    Stamm_Sachkonten.BEZEICHNUNG = Felder_Sach[2].Replace("\"", "");

                    // A converted number such as "1200.3" is split. KONTO becomes "1200", and the
                    // sub-account is built from "3" with the row's label and the main account
                    // "1200". Only the first two parts are used. Convert.ToInt64 on
                    // Mandant_Nummer_Neu throws for a non-numeric client number.
                    string[] EinzelValues = Stamm_Sachkonten.KONTO.Split('.');


                    if (EinzelValues.Length > 1)
                    {
                        Stamm_Sachkonten.KONTO = EinzelValues[0];

                        Stamm_Unterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                                                       faktoren.Wj_Beginn,
                                                                       EinzelValues[1],
                                                                       Stamm_Sachkonten.BEZEICHNUNG,
                                                                       EinzelValues[0]);

                        Stamm_Sachkonten.KURZBEZ = ""; // da keine StammDaten für Sachkonto bestehen
                        Stamm_Sachkonten.BEZEICHNUNG = ""; // da keine StammDaten für Sachkonto bestehen

                    }

                    // Numbers are extended through Sachkonto_Nummern_Erweitern only when KONTO
                    // parses. A KONTO that does not parse then throws at the range check below and
                    // goes to ErrorResult.
                    if (Double.TryParse(Stamm_Sachkonten.KONTO, out double num_Product))
                    {
                        Stamm_Sachkonten.Sachkonto_Nummern_Erweitern(Stamm_Sachkonten, faktoren);

                    }

                    



                    //Debitoren, Kreditoren werden nie aufbereitet
                    if (Convert.ToInt64(Stamm_Sachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        // Accounts above the general ledger range are skipped here without a hint.
                        // Neither the account nor its sub-account is stored.
                        continue;
                    }

                    Stamm_Sachkonten.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Stamm_Sachkonten);

                    // The sub-account is stored only when its SATZARTUKTO is "UK". The check comes
                    // after the range filter, so sub-accounts of skipped main accounts are never
                    // stored.
                    if (Stamm_Unterkonten.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Stamm_Unterkonten);
                    }


                    // Sub-account rows have their labels cleared, so if such a row is the first to
                    // use a main account number, that number keeps an empty label even when a
                    // later plain row carries one.
                    if (!Dict_Beschriftungen.ContainsKey(Stamm_Sachkonten.KONTO))
                        Dict_Beschriftungen.Add(Stamm_Sachkonten.KONTO, Stamm_Sachkonten.KURZBEZ);


                }
                catch (Exception ex)
                {
                    if (Stamm_Sachkonten.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            Liste_Sachkonten.Clear();

            // Sorts the complete general ledger list by numeric account.
            var SortList_Sachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64((StammSachkonten.KONTO)));
            thirdPartyProvidersImport.ListeStammSachkonten = SortList_Sachkonten.ToList();

            List<Sachkonto> Liste_Sachkonto_Distinct = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            try
            {
                // A failure while sorting sub-accounts only shows a message, and the sub-account
                // list then stays in its current order.
                var SortList_Unterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64((StammUnterkonto.KONTO)));
                thirdPartyProvidersImport.ListeStammUnterkonten = SortList_Unterkonten.ToList();
            }
            catch (Exception exc)
            {
                System.Windows.Forms.MessageBox.Show(exc.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Reads single postings from elopj.csv into a local list and hands them to
        /// Buchungen_Einzeln_BSL4 at the end. Field 6 is the posting number, 8 the account, 10 the
        /// counter account, 4 the document number, 5 the document date, 12, 14 and 18 the debit,
        /// credit and opening amounts, and 21 to 24 the text and free fields.
        /// </summary>
        void Buchungen(string path
                       , Faktoren faktoren
                       , Kontenrahmen kontenrahmen_Alt
                       , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> localBuchungs = new List<Buchung>();
            List<string[]> Liste_Buchung = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            
            int DatenSatz = 0;

            foreach (string[] Felder_Buchung in Liste_Buchung)
            {
                Buchung Einzelbuchung = new Buchung();
                Unterkonto localUnterkonto = new Unterkonto();
                DatenSatz++;

                try
                {
                    Einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The posting number is also used as the second document number and, at the
                    // end, as the sort key.
                    Einzelbuchung.Buchungssatznummer = Felder_Buchung[6].Replace("\"", "");
                    Einzelbuchung.BELEGNR2 = Einzelbuchung.Buchungssatznummer;

                    Einzelbuchung.AltKonto = Felder_Buchung[8].Replace("\"", "");

                    if (Double.TryParse(Einzelbuchung.AltKonto, out double num))
                    {
                        Einzelbuchung.AltKonto = num.ToString();
                    }

                    bool SkipConto = false;

                    // SkipKonto_Check receives the integer form of a numeric account, or the raw
                    // text otherwise. Skipped rows disappear without a hint.
                    if (Double.TryParse(Einzelbuchung.AltKonto, out num))
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Einzelbuchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Einzelbuchung.AltKonto);
                    }

                    if (SkipConto) { continue; }

                    // Ermitteln_Konto converts AltKonto and sets Abgelehnt when that fails.
                    // Rejected postings go to the static hint list of ThirdPartyProvidersImport.
                    Einzelbuchung.KONTO = Einzelbuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, localUnterkonto).ToString();

                    if (Einzelbuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Einzelbuchung);
                        continue;
                    }
                      
                    if (string.IsNullOrEmpty(Felder_Buchung[12].Replace("\"", ""))) { Einzelbuchung.BetragSoll = 0;}
                    else { Einzelbuchung.BetragSoll = Convert.ToDouble(Felder_Buchung[12].Replace("\"", "")); }

                    if (string.IsNullOrEmpty(Felder_Buchung[14].Replace("\"", ""))) { Einzelbuchung.BetragHaben = 0; }
                    else { Einzelbuchung.BetragHaben = Convert.ToDouble(Felder_Buchung[14].Replace("\"", "")); }

                    if (string.IsNullOrEmpty(Felder_Buchung[18].Replace("\"", ""))) { Einzelbuchung.BetragSaldovortrag = 0; }
                    else { Einzelbuchung.BetragSaldovortrag = Convert.ToDouble(Felder_Buchung[18].Replace("\"", "")); }

                    // Debit wins, then credit with its sign flipped, then the opening amount. For
                    // example, an empty debit and a credit of 250 give BETRAG -250. A zero result
                    // drops the row before the counter account is examined.
                    if (Einzelbuchung.BetragSoll != 0) { Einzelbuchung.BETRAG = Einzelbuchung.BetragSoll; }
                    else if (Einzelbuchung.BetragHaben != 0) { Einzelbuchung.BETRAG = Einzelbuchung.BetragHaben * -1; }
                    else { Einzelbuchung.BETRAG = Einzelbuchung.BetragSaldovortrag; }

                    if (Einzelbuchung.BETRAG == 0) { continue; }

                    Einzelbuchung.BELEGNR = Felder_Buchung[4].Replace("\"", "");

                    Einzelbuchung.AltGegenkonto = Felder_Buchung[10].Replace("\"", "");
                    // Only the exact text "0" is replaced by the clearing account. The comparison
                    // runs before the numeric normalisation below.
                    if(Einzelbuchung.AltGegenkonto == "0")
                    {
                        Einzelbuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }


                    if (Double.TryParse(Einzelbuchung.AltGegenkonto, out num))
                    {
                        Einzelbuchung.AltGegenkonto = num.ToString();
                    }

                    SkipConto = false;

                    if (Double.TryParse(Einzelbuchung.AltGegenkonto, out num))
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Einzelbuchung.AltGegenkonto).ToString());
                    }
                    else
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Einzelbuchung.AltGegenkonto);
                    }

                    if (SkipConto) { continue; }


                    // Resolves the counter account in the same way. A rejection here also puts the
                    // posting on the hint list and skips it.
                    Einzelbuchung.GEGENKONTO = Einzelbuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, localUnterkonto).ToString();
                    

                    if (Einzelbuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Einzelbuchung);
                        continue;
                    }
                     
                    Einzelbuchung.BELEGDATUM = Felder_Buchung[5].Replace("\"", "");
                    // Convert.ToDateTime parses the document date with the current culture. The
                    // date is checked against the booking period through
                    // BelegdatumsPruefung_mit_BuchungsdatumTag before it becomes the booking date.
                    Einzelbuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Einzelbuchung.BELEGDATUM),faktoren);

                    Einzelbuchung.BUCHUNGSDATUMTAG = Einzelbuchung.BELEGDATUM;

                    // WjMonat receives the calendar month of the booking date. For a date parsed
                    // as 15.03.2023, that is 3, with year "2023" and month "3".
                    Einzelbuchung.WjMonat = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Month;
                    Einzelbuchung.KaldenderJahrJahr = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                    Einzelbuchung.KaldenderJahrMonat = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();




                    // Semicolons are removed from the posting text.
                    Einzelbuchung.BUCHUNGSTEXT = Felder_Buchung[23].Replace("\"", "").Replace(";", "");
                    Einzelbuchung.BU_FREIESFELD1 = Felder_Buchung[22].Replace("\"", "");
                    Einzelbuchung.BU_FREIESFELD2 = Felder_Buchung[21].Replace("\"", "");
                    Einzelbuchung.BU_FREIESFELD19 = Felder_Buchung[24].Replace("\"", "");

                    // Both calls use the old numbers. Convert.ToInt64 throws for a non-numeric old
                    // account or counter account, and the row then goes to ErrorResult.
                    Einzelbuchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Einzelbuchung.AltKonto), faktoren);
                    Einzelbuchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Einzelbuchung.AltGegenkonto), faktoren);

                    //Eröffnungsbilanzkonto
                    if (Convert.ToInt64(Einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                       Convert.ToInt64(Einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // A posting whose account or counter account is the general ledger, debtor
                        // or creditor opening-balance account gets key 7, and its amount is copied
                        // into BetragSaldovortrag. The checks run in that order and stop at the
                        // first match. All other postings get key 4.
                        Einzelbuchung.BUCHUNGSSL = "7";
                        Einzelbuchung.BetragSaldovortrag = Einzelbuchung.BETRAG;
                    }
                    //Eröffnungsbilanzkonto Debitoren
                    else if (Convert.ToInt64(Einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                        Convert.ToInt64(Einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Einzelbuchung.BUCHUNGSSL = "7";
                        Einzelbuchung.BetragSaldovortrag = Einzelbuchung.BETRAG;
                    }
                    //Eröffnungsbilanzkonto Kreditoren
                    else if (Convert.ToInt64(Einzelbuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                        Convert.ToInt64(Einzelbuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Einzelbuchung.BUCHUNGSSL = "7";
                        Einzelbuchung.BetragSaldovortrag = Einzelbuchung.BETRAG;
                    }
                    else
                    {
                        Einzelbuchung.BUCHUNGSSL = "4";
                    }


                    //sortlist
                    Einzelbuchung.SortNumber = Einzelbuchung.Buchungssatznummer;
                    // Postings are collected locally. Only a completed loop passes them on.
                    localBuchungs.Add(Einzelbuchung);

                }
                catch (Exception ex)
                {
                    // Any answer other than OK returns before Buchungen_Einzeln_BSL4, so none of
                    // this file's postings are handed over.
                    if (Einzelbuchung.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Buchung.Clear();
            // Hands over every posting collected from the file in one call.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(localBuchungs,faktoren);
                      
            
        }

        /// <summary>
        /// Builds postings from the balance list instead of single postings. Each row can yield up
        /// to three postings: an opening posting with key 7 for field 6, and movement postings with
        /// key 4 for the debit and credit totals in fields 8 and 9. All of them are appended
        /// directly to ListeBuchung.
        /// </summary>
        void Buchungen_Saldenliste(string path
                                   , Faktoren faktoren
                                   , Kontenrahmen kontenrahmen_Alt
                                   , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> Liste_Buchung = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int DatenSatz = 0;

            foreach (string[] Felder_Buchung in Liste_Buchung)
            {
                Saldo Saldenbuchung         = new Saldo();
                DatenSatz++;
                Buchung Einzelbuchung       = new Buchung();
                Unterkonto localUnterkonto  = new Unterkonto();

                // Never changes from 0, so every posting created here has booking circle 0.
                int local_buchungskreis     = 0;

                string local_skrAlt         = string.Empty;
                string local_skrNeu         = string.Empty;
                string local_ukonto         = string.Empty;

                

                try
                {
                    Einzelbuchung.AltKonto = Felder_Buchung[3].Replace("\"", "");

                    // A row without an account is booked on the clearing account.
                    if (Einzelbuchung.AltKonto == string.Empty) { Einzelbuchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }

                    if (Double.TryParse(Einzelbuchung.AltKonto, out double num))
                    {
                        Einzelbuchung.AltKonto = num.ToString();
                    }

                    bool SkipConto = false;

                    if (Double.TryParse(Einzelbuchung.AltKonto, out num))
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Einzelbuchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipConto = kontenrahmen_Alt.SkipKonto_Check(Einzelbuchung.AltKonto);
                    }

                    if (SkipConto) { continue; }

                    Einzelbuchung.KONTO = Einzelbuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, localUnterkonto).ToString();


                    if (Einzelbuchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Einzelbuchung);
                        continue;
                    }


                    // The converted account data is saved here because Einzelbuchung is replaced
                    // by a new instance for each posting built below.
                    local_skrAlt = Einzelbuchung.AltKonto;
                    local_skrNeu = Einzelbuchung.KONTO;
                    local_ukonto = Einzelbuchung.UKONTO_KONTO;

                    // Rows on the opening-balance accounts are skipped, because those accounts
                    // serve as counter accounts of the opening postings.
                    if(Einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                        Einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                        Einzelbuchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) { continue; }

                    // For example, an opening balance of -500 sets EbHaben to 500, and 500 sets
                    // EbSoll to 500. The posting itself uses the signed EbSaldo.
                    Saldenbuchung.EbSaldo = Convert.ToDouble(Felder_Buchung[6].Replace("\"", ""));

                    if (Saldenbuchung.EbSaldo < 0) { Saldenbuchung.EbHaben = Saldenbuchung.EbSaldo*-1; }
                    else { Saldenbuchung.EbSoll = Saldenbuchung.EbSaldo;}


                    //Eröffnungsbuchung einfügen
                    if (Saldenbuchung.EbSaldo != 0)
                    {

                        // From here on, an exception reaches ErrorResult through this new
                        // instance, not through the one used for conversion.
                        Einzelbuchung = new Buchung();
                        localUnterkonto = new Unterkonto();

                        Einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Einzelbuchung.BUCHUNGSKREIS = local_buchungskreis;


                        
                        Einzelbuchung.BUCHUNGSSL = "7";

                        Einzelbuchung.AltKonto   = local_skrAlt;
                        Einzelbuchung.KONTO      = local_skrNeu;
                        Einzelbuchung.UKONTO_KONTO = local_ukonto;

                        


                        // The counter account is chosen from the old number times the factors, not
                        // from the converted KONTO. For example, old account 1200 with factor 1
                        // and ledger upper bound 9999 is within the ledger range and gets the
                        // general ledger opening account. Inside the debtor range it gets the
                        // debtor opening account, and anything else gets the creditor opening
                        // account.
                        if (Convert.ToInt64(Einzelbuchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            { Einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }
                        else if (Convert.ToInt64(Einzelbuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                                 Convert.ToInt64(Einzelbuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        { Einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); }
                        else { Einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); }


                        Einzelbuchung.BETRAG = Saldenbuchung.EbSaldo;

                        
                        // Opening postings are dated in fiscal month 1. The date text comes from
                        // ToShortDateString and is parsed back with the same culture.
                        Einzelbuchung.WjMonat            = 1;


                        Einzelbuchung.BUCHUNGSDATUMTAG   = faktoren.BuchungsMonat(Convert.ToInt32(Einzelbuchung.WjMonat)).ToShortDateString();
                        Einzelbuchung.KaldenderJahrMonat = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Einzelbuchung.KaldenderJahrJahr  = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        


                        Einzelbuchung.BELEGDATUM = Einzelbuchung.BUCHUNGSDATUMTAG;

                        // The document number is the account and the month, for example "1200_1".
                        Einzelbuchung.BELEGNR = Einzelbuchung.KONTO + "_" + Einzelbuchung.WjMonat.ToString();

                        Einzelbuchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(Einzelbuchung);

                    }

                    // A non-zero debit total becomes a positive posting against the clearing
                    // account. The month comes from Saldo_LetzterMonat_WjMonat, called with the
                    // new posting's WjMonat.
                    Saldenbuchung.JvkzSoll = Convert.ToDouble(Felder_Buchung[8].Replace("\"", ""));

                    if (Saldenbuchung.JvkzSoll != 0)
                    {

                        Einzelbuchung                  = new Buchung();
                        localUnterkonto                = new Unterkonto();
                        Einzelbuchung.MANDANT          = faktoren.Mandant_Nummer_Neu;
                        Einzelbuchung.BUCHUNGSKREIS    = local_buchungskreis;

                        Einzelbuchung.BUCHUNGSSL       = "4";
                        Einzelbuchung.AltKonto         = local_skrAlt;
                        Einzelbuchung.KONTO            = local_skrNeu;
                        Einzelbuchung.UKONTO_KONTO     = local_ukonto;
                        Einzelbuchung.GEGENKONTO       = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        
                        Einzelbuchung.BETRAG           = Saldenbuchung.JvkzSoll;
                        Einzelbuchung.WjMonat          = Saldenbuchung.Saldo_LetzterMonat_WjMonat(Einzelbuchung.WjMonat, faktoren);

                        Einzelbuchung.BUCHUNGSDATUMTAG     = faktoren.BuchungsMonat(Convert.ToInt32(Einzelbuchung.WjMonat)).ToShortDateString();
                        Einzelbuchung.KaldenderJahrMonat   = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Einzelbuchung.KaldenderJahrJahr    = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();

                            
                        

                        Einzelbuchung.BELEGDATUM   = Einzelbuchung.BUCHUNGSDATUMTAG;
                        // The debit and credit postings of one account get the same month, and
                        // therefore the same document number.
                        Einzelbuchung.BELEGNR      = Einzelbuchung.KONTO + "_" + Einzelbuchung.WjMonat.ToString();
                        Einzelbuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(Einzelbuchung);
                    }

                    Saldenbuchung.JvkZHaben = Convert.ToDouble(Felder_Buchung[9].Replace("\"", ""));

                    // A non-zero credit total becomes a posting with the sign flipped. For
                    // example, 300 gives BETRAG -300 against the clearing account.
                    if (Saldenbuchung.JvkZHaben != 0)
                    {
                        Einzelbuchung = new Buchung();
                        localUnterkonto = new Unterkonto();

                        Einzelbuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Einzelbuchung.BUCHUNGSKREIS = local_buchungskreis;

                        Einzelbuchung.BUCHUNGSSL = "4";
                        Einzelbuchung.AltKonto = local_skrAlt;
                        Einzelbuchung.KONTO = local_skrNeu;
                        Einzelbuchung.UKONTO_KONTO = local_ukonto;
                        Einzelbuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        

                        Einzelbuchung.BETRAG = Saldenbuchung.JvkZHaben*-1;
                        Einzelbuchung.WjMonat = Saldenbuchung.Saldo_LetzterMonat_WjMonat(Einzelbuchung.WjMonat,faktoren);

                        Einzelbuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Einzelbuchung.WjMonat)).ToShortDateString();
                        Einzelbuchung.KaldenderJahrMonat = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Einzelbuchung.KaldenderJahrJahr = DateTime.Parse(Einzelbuchung.BUCHUNGSDATUMTAG).Year.ToString();


                        Einzelbuchung.BELEGDATUM = Einzelbuchung.BUCHUNGSDATUMTAG;

                        Einzelbuchung.BELEGNR = Einzelbuchung.KONTO + "_" + Einzelbuchung.WjMonat.ToString();

                        Einzelbuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(Einzelbuchung);
                    }

                }
                catch (Exception ex)
                {
                    // An exception partway through leaves the postings already added for this row
                    // in ListeBuchung. Any answer other than OK ends the file.
                    if (Einzelbuchung.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Buchung.Clear();


        }

        /// <summary>
        /// Turns each balance list row into a Saldo dated at fiscal year end, with the clearing
        /// account as counter account, and files it by account type. The three balance lists are
        /// then sorted by numeric account.
        /// </summary>
        void Saldenliste(string path
                         , Faktoren faktoren
                         , Kontenrahmen kontenrahmen_Alt
                         , ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Saldenliste = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            
            int DatenSatz = 0;

            foreach (string[] Felder_Saldenliste in Liste_Saldenliste)
            {
                Saldo Stamm_Saldo = new Saldo();
                DatenSatz++;

                try
                {
                    Stamm_Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Stamm_Saldo.MANDANT          = faktoren.Mandant_Nummer_Neu;


                    Stamm_Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    // The account in field 3 must be an integer. A header or text value throws and
                    // goes to ErrorResult, and "0001200" becomes "1200".
                    Stamm_Saldo.AltKonto       = Felder_Saldenliste[3].Replace("\"", "");
                    Stamm_Saldo.AltKonto       = Convert.ToInt64(Stamm_Saldo.AltKonto).ToString();

                    // The file's type letters are mapped: "K" becomes "D" and "L" becomes "K",
                    // while "S" and any other value stay as they are. Rows whose type is not S, D
                    // or K after mapping are silently not stored.
                    Stamm_Saldo.TypKonto       = Felder_Saldenliste[2].Replace("\"", "");
                    if (Stamm_Saldo.TypKonto == "K") { Stamm_Saldo.TypKonto = "D"; }
                    else if (Stamm_Saldo.TypKonto == "L") { Stamm_Saldo.TypKonto = "K"; }

                    // Any '.' part of the converted number is dropped, and no sub-account is
                    // created here.
                    Stamm_Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Stamm_Saldo.AltKonto, faktoren.KrWechselAktiv);

                    string[] EinzelValues = Stamm_Saldo.KONTO.Split('.');
                    if (EinzelValues.Length > 1)
                    {
                        Stamm_Saldo.KONTO = EinzelValues[0];
                    }



                    Stamm_Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Stamm_Saldo.KONTO), Stamm_Saldo.AltKonto, faktoren);

                    Stamm_Saldo.EbSaldo = Convert.ToDouble(Felder_Saldenliste[6].Replace("\"", ""));
                    if (Stamm_Saldo.EbSaldo < 0) { Stamm_Saldo.EbHaben = Stamm_Saldo.EbSaldo * -1; }
                    else { Stamm_Saldo.EbSoll = Stamm_Saldo.EbSaldo; }


                    Stamm_Saldo.JvkzSoll = Convert.ToDouble(Felder_Saldenliste[8].Replace("\"", ""));
                    Stamm_Saldo.JvkZHaben = Convert.ToDouble(Felder_Saldenliste[9].Replace("\"", ""));
                    // SaldoLetzterMonat is given the debit and credit totals from fields 8 and 9,
                    // parsed again from the raw fields.
                    Stamm_Saldo.SaldoLetzterMonat(Convert.ToDouble(Felder_Saldenliste[8].Replace("\"", "")),Convert.ToDouble(Felder_Saldenliste[9].Replace("\"", "")),faktoren);

                    // For example, an opening balance of 1000, debit 250.50 and credit 100.25 give
                    // a movement of 150.25 and an end balance of 1150.25, each rounded to two
                    // places.
                    Stamm_Saldo.JahrBewegung = Math.Round((Stamm_Saldo.JvkzSoll - Stamm_Saldo.JvkZHaben),2);
                    Stamm_Saldo.EndSaldo = Math.Round((Stamm_Saldo.EbSaldo + Stamm_Saldo.JahrBewegung), 2);


                    // A label is found only when KONTO matches, as text, a key stored by the
                    // account readers on this instance. Otherwise BEZEICHNUNG stays unset.
                    if (Dict_Beschriftungen.ContainsKey(Stamm_Saldo.KONTO))
                        Stamm_Saldo.BEZEICHNUNG = Dict_Beschriftungen[Stamm_Saldo.KONTO];

                    if (Stamm_Saldo.TypKonto == "S")
                    {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Stamm_Saldo);
                    }
                    else if (Stamm_Saldo.TypKonto == "D")
                    {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Stamm_Saldo);
                    }
                    else if (Stamm_Saldo.TypKonto == "K")
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Stamm_Saldo);
                    }

                }
                catch (Exception ex)
                {
                    if (Stamm_Saldo.ErrorResult(ex, DatenSatz) == System.Windows.Forms.DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Saldenliste.Clear();

            // Each balance list is re-sorted in full, including entries from earlier calls. An
            // early return from the error dialog skips these sorts.
            var SortList_Sal_Deb = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64((k.KONTO)));
            thirdPartyProvidersImport.ListeSaldenDebitoren = SortList_Sal_Deb.ToList();

            var SortList_Sal_Kred = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64((k.KONTO)));
            thirdPartyProvidersImport.ListeSaldenKreditoren = SortList_Sal_Kred.ToList();

            var SortList_Sal_Sach = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64((k.KONTO)));
            thirdPartyProvidersImport.ListeSaldenSachkonten = SortList_Sal_Sach.ToList();
        }
        #endregion

    }
}
