/*
 * Implements IThirdPartyProvider for exports named "BMD". It recognises such an export by its file
 * set, builds one Mandantenstamm from index.xml and the account CSV files, and reads Sachkonten,
 * Debitoren, Kreditoren and kontoblatt.csv bookings into a ThirdPartyProvidersImport. Detection
 * runs through CanConvert and SetControls, and MandantenstammAusWirtschaftsjahr then fills name,
 * place, key account numbers and account lengths. DatenEinlesen finds the CSV files under
 * faktoren.Path_Import and lets DatenfelderErmitteln map every table's column names to positions
 * from index.xml. Only then does it run the readers, which look up each column through those maps.
 * Rows that fail account conversion go to static hint lists on ThirdPartyProvidersImport, and
 * per-row exceptions go to each record's ErrorResult, whose answer decides between skipping the
 * row and abandoning the rest of the file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Xml;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Holds no per-import state apart from the settable flags and the encoding. Everything read
    /// lands in the Mandantenstamm or ThirdPartyProvidersImport objects passed in, or in the static
    /// hint lists.
    /// </summary>
    public class Bmd : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed for this provider; the setting cannot be changed from outside because the property
        /// has no setter.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";
        /// <summary>
        /// These three flags have setters, unlike the rest of the flags below, so the caller can
        /// change them per run; nothing in this class reads them.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// The chk_* pairs fix which import sections the UI offers. Buchungen, Debitoren,
        /// Finanzbuchhaltung, Kreditoren and Sachkonten are enabled and pre-checked, Mandant is
        /// checked but locked, and Anlagenbuchhaltung, OpListen and SaldenListen are off and
        /// locked.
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
        public bool FreieFelder => true;
        public bool skipKonten_Standard => true;
        /// <summary>
        /// Prefix handling is switched off entirely, so both prefix values stay 0 and neither
        /// prefix option can be enabled.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// Used for every file read in this class, both by File.ReadAllLines during analysis and by
        /// Faktoren.PrepareData during import. Changing it affects how umlauts in account names and
        /// in the "saldenvorträge" search text are matched.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        /// <summary>
        /// Bmd does not override ToString, so this is the namespace-qualified type name;
        /// Split('.').Last() on it yields "Bmd", which is stored as the provider name and passed to
        /// error messages.
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Returns true only when all five required files are among the given paths; with an empty
        /// sequence every flag stays false and the result is false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            //Dateien JOURNAL.CSV + SACHKONTEN.CSV + PERSONENKONTEN_DEBITOREN.CSV + PERSONENKONTEN_KREDITOREN.CSV +INDEX.XML

            string File_Journal = "journal.csv";
            string File_Sachkonten = "sachkonten.csv";
            string File_Personenkonten_Debitoren = "personenkonten_debitoren.csv";
            string File_Personenkonten_Kreditoren = "personenkonten_kreditoren.csv";
            string File_Index = "index.xml";

            bool Sachkonten = false;
            bool Journal = false;
            bool Debitoren = false;
            bool Kreditoren = false;
            bool Index = false;

            foreach (var Datei in FremdanbieterInfos)
            {
                // FileInfo is used only to cut the path down to its last segment; the file does
                // not have to exist for Name to work.
                FileInfo file = new FileInfo(Datei);

                // Journal is matched by substring and the other four by exact name, so a file such
                // as "x_journal.csv" satisfies the journal check while "x_sachkonten.csv" does
                // not. The comparison is case-insensitive through ToLower.
                if (file.Name.ToLower().Contains(File_Journal))
                {
                    Journal = true;
                }

                if (file.Name.ToLower().Equals(File_Sachkonten))
                {
                    Sachkonten = true;
                }

                if (file.Name.ToLower().Equals(File_Personenkonten_Debitoren))
                {
                    Debitoren = true;
                }

                if (file.Name.ToLower().Equals(File_Personenkonten_Kreditoren))
                {
                    Kreditoren = true;
                }

                if (file.Name.ToLower().Equals(File_Index))
                {
                    Index = true;
                }
            }

            // A single missing file, for example index.xml, makes the whole export unrecognised.
            return Journal && Sachkonten && Debitoren && Kreditoren && Index;
        }

        /// <summary>
        /// Builds a fresh list on every call, so callers may change it without affecting later
        /// calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // Alle Unterstützen Datenformate des Fremdanbieters
            List<string> vs = new List<string>();
            vs.Add("BMD");

            return vs;
        }
        
        /// <summary>
        /// True only if ProviderName equals "BMD" exactly, with case preserved; the loop stops at
        /// the first match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool boolTest = false;

            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    boolTest = true;
                    break;
                }
            }

            return boolTest;
        }

        /// <summary>
        /// Produces a list that always holds exactly one Mandantenstamm, whatever branch is taken.
        /// Name and Ort come from index.xml, the key account numbers from sachkonten.csv, and the
        /// account lengths from the two personenkonten files. Saved data from dtb_mandant2.csv is
        /// merged in at the end. ms.Result carries success or failure to the caller.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse performs the manual provider check and supplies the error prompt used when
            // that check fails.
            Analyse analyse = new Analyse();

            List<Mandantenstamm> liste_Mandantenstamm = new List<Mandantenstamm>();

            // This single instance is filled step by step by every section below and is the object
            // returned in all cases.
            Mandantenstamm ms = new Mandantenstamm();

            // Validierung ob fremdanbieter der richtige ist, Process CanConvert wird zuerst abgearbeitet
            // bei manuell wird der CanConvert nicht aufgerufen!

            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, ms);
            }
            else
            {
                ms.Result = true;
            }

            // When the manual check failed and the user answers the prompt with anything other
            // than "OK", control falls past this block to the saved-Mandant section and ms is
            // still returned, with Result false.
            if (!ms.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    ms.Mandantennummer = string.Empty;
                    liste_Mandantenstamm.Add(ms);
                    return liste_Mandantenstamm;
                }
            }
            else
            {
                List<string> Mandantenstamm_index_Files = new List<string>();

                // Searches all subfolders; the count decides below whether the folder holds one
                // data set or several.
                Mandantenstamm_index_Files = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one sachkonten.csv below PathZeitraum is rejected. The count and "Bmd"
                // are passed to the error prompt, and ms is returned with Result false without
                // reading anything else.
                if (Mandantenstamm_index_Files.Count > 1)
                {
                    string test = ms.Error_AnzahlJahre_Result(Mandantenstamm_index_Files.Count, NameDerKlasse.Split('.').Last()).ToString();
                    Mandantenstamm_index_Files.Clear();
                    ms.Mandantennummer = string.Empty;
                    ms.Result = false;
                    liste_Mandantenstamm.Add(ms);

                    return liste_Mandantenstamm;
                }

                #region index.xml lesen

                try
                {
                    // Every index.xml below PathZeitraum is read in turn, and each overwrites the
                    // same ms fields, so the last file enumerated wins.
                    foreach (var indexxml in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        var file = new FileInfo(indexxml);

                        string MandantenstammMandantInt = file.Directory.Name; // Mandanten ID

                        var dataSupplierList = new List<string>();

                        var _document = new XmlDocument();
                        // With no resolver, Load does not fetch external resources such as DTDs
                        // that the file refers to.
                        _document.XmlResolver = null;
                        _document.Load(file.FullName);

                        // Each DataSupplier element's inner markup is kept as text and parsed by
                        // splitting on tag strings rather than through the XML API.
                        System.Xml.XmlNodeList nodeList = _document.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < nodeList.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones, so both
                            // ends of an element split the same way. Any slash inside the values
                            // is lost as well.
                            dataSupplierList.Add(nodeList[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < dataSupplierList.Count; i++)
                        {
                            string[] Check1 = { "<Name>", "<Location>", "<Comment>" };
                            // Worked example:
                            // "<Name>A<Name><Location>B<Location><Comment>C<Comment>" splits into
                            // "", "A", "", "B", "", "C", "". So index 1 is the name and index 3
                            // the place, provided Name comes before Location.
                            string[] check2 = dataSupplierList[i].Split(Check1, StringSplitOptions.None);
                            // InnerXml keeps "&" escaped as "&amp;". Here it is written out as
                            // "und" instead of being unescaped.
                            string Kurzbezeichung = check2[1].Replace("&amp;", "und");
                            string Ort = check2[3];

                            // With several DataSupplier entries, each pass overwrites these
                            // fields, so the last entry decides Name1, Kurzbezeichnung and Ort.
                            ms.Name1 = Kurzbezeichung;
                            ms.Kurzbezeichnung = Kurzbezeichung;
                            ms.Ort = Ort;

                            // The folder holding index.xml becomes the source path for later
                            // reading of the accounts.
                            ms.PathOriginalFibu = file.DirectoryName;
                            ms.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A read or parse error is only shown; processing continues with the account
                    // analysis, and ms keeps whatever fields were set before the error.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                #endregion

                #region Datensätze analysieren

                // Any exception inside this try block, for example a non-numeric account number in
                // Convert.ToInt64 or a row with fewer than two fields, is swallowed by the empty
                // catch. The remaining analysis is skipped, and ms is still returned.
                try
                {
                    List<string> FileName_Sachkonten = new List<string>();
                    List<string> Liste_Sachkonten = new List<string>();

                    List<string> FileName_Debitoren = new List<string>();
                    List<string> Liste_Debitoren = new List<string>();

                    List<string> FileName_Kreditoren = new List<string>();
                    List<string> Liste_Kreditoren = new List<string>();

                    List<int> Liste_Laenge_Debitoren = new List<int>();
                    List<int> Liste_Laenge_Kreditoren = new List<int>();
                    List<int> Liste_Laenge_Personenkonten = new List<int>();

                    #region Sachkonten

                    // Ermittlung Sachkontenlänge

                    FileName_Sachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    // Without a sachkonten.csv the key account numbers stay unset and
                    // Art_Laenge_Sachkonten is not marked.
                    if (FileName_Sachkonten.Count > 0)
                    {
                        // Spalte is the column searched for the account name (index 1), and Zeile
                        // is the column that supplies the account number (index 0).
                        int Spalte = 1;
                        int Zeile = 0;

                        string Kontonummer_Bank = string.Empty;
                        string Kontonummer_Forderungen = string.Empty;
                        string Kontonummer_Geldtransit = string.Empty;
                        string Kontonummer_Kasse = string.Empty;
                        string Kontonummer_Mandant = string.Empty;
                        string Kontonummer_Saldenvortraege = string.Empty;
                        string Kontonummer_Verbindlichkeiten = string.Empty;

                        // Because of the check above, this list holds at most one path here.
                        Liste_Sachkonten = File.ReadAllLines(FileName_Sachkonten[0], encoding).ToList();

                        //BANK
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Kontonummer_Bank = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                // The round trip through Int64 drops leading zeros: a row
                                // "00001800";"Bank X" yields Kontonummer_Bank "1800".
                                Kontonummer_Bank = Convert.ToString(Convert.ToInt64(Kontonummer_Bank));
                                break;
                            }
                        }

                        //Forderungen aus
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Kontonummer_Forderungen = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Forderungen = Convert.ToString(Convert.ToInt64(Kontonummer_Forderungen));
                                break;
                            }
                        }

                        //Geldtransit
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Kontonummer_Geldtransit = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Geldtransit = Convert.ToString(Convert.ToInt64(Kontonummer_Geldtransit));
                                break;
                            }
                        }

                        //Kasse
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kontonummer_Kasse = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Kasse = Convert.ToString(Convert.ToInt64(Kontonummer_Kasse));
                                break;
                            }
                        }

                        //EDV
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                Kontonummer_Mandant = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Mandant = Convert.ToString(Convert.ToInt64(Kontonummer_Mandant));
                                break;
                            }
                        }

                        //Saldenvorträge, Sachkonten
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                Kontonummer_Saldenvortraege = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Saldenvortraege = Convert.ToString(Convert.ToInt64(Kontonummer_Saldenvortraege));
                                break;
                            }
                        }

                        //Verbindlichkeiten aus
                        for (int i = 0; i < Liste_Sachkonten.Count; i++)
                        {
                            if (Liste_Sachkonten[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                Kontonummer_Verbindlichkeiten = Liste_Sachkonten[i].Split(';').ElementAt(Zeile).Replace("\"", string.Empty);
                                Kontonummer_Verbindlichkeiten = Convert.ToString(Convert.ToInt64(Kontonummer_Verbindlichkeiten));
                                break;
                            }
                        }

                        // The seven numbers are handed over together, and the code below then
                        // reads ms.LaengeSachkonten, so a non-empty value there means the account
                        // length could be derived from them.
                        ms.SkrParameter(ms, Kontonummer_Bank, Kontonummer_Forderungen, Kontonummer_Geldtransit, Kontonummer_Kasse, Kontonummer_Mandant, Kontonummer_Saldenvortraege, Kontonummer_Verbindlichkeiten);

                        // "ermittelt" records that the length was derived from the data rather
                        // than entered.
                        if (!string.IsNullOrEmpty(ms.LaengeSachkonten))
                        {
                            ms.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    #endregion

                    #region Debitoren

                    // Ermittlung Debitorenlänge

                    FileName_Debitoren = Directory.EnumerateFiles(PathZeitraum, "personenkonten_debitoren.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (FileName_Debitoren.Count > 0)
                    {
                        Liste_Debitoren = File.ReadAllLines(FileName_Debitoren[0], encoding).ToList();

                        // Every line adds one length, including a header line if the file has one,
                        // because a non-numeric value keeps its own text length.
                        for (int i = 0; i < Liste_Debitoren.Count; i++)
                        {
                            string result = Liste_Debitoren[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double Number;

                            // Parsing as a number strips leading zeros: "0010001" becomes "10001"
                            // and contributes a length of 5.
                            if (double.TryParse(result, out Number))
                            {
                                result = Number.ToString();
                            }

                            Liste_Laenge_Debitoren.Add(result.Length);
                            // Debitor and Kreditor lengths are also collected together here, so
                            // the combined list holds one entry per line of both files.
                            Liste_Laenge_Personenkonten.Add(result.Length);
                        }
                    }

                    #endregion

                    #region Kreditoren

                    // Ermittlung Kreditorenlänge

                    FileName_Kreditoren = Directory.EnumerateFiles(PathZeitraum, "personenkonten_kreditoren.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (FileName_Kreditoren.Count > 0)
                    {
                        Liste_Kreditoren = File.ReadAllLines(FileName_Kreditoren[0], encoding).ToList();

                        for (int i = 0; i < Liste_Kreditoren.Count; i++)
                        {
                            string result = Liste_Kreditoren[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double Number;

                            if (double.TryParse(result, out Number))
                            {
                                result = Number.ToString();
                            }

                            Liste_Laenge_Kreditoren.Add(result.Length);
                            Liste_Laenge_Personenkonten.Add(result.Length);
                        }
                    }

                    #endregion

                    // Receives the debitor, kreditor and combined lengths. The Result check right
                    // after it shows that this call can mark ms as failed.
                    ms.Personen_Laengen(ms, Liste_Laenge_Debitoren, Liste_Laenge_Kreditoren, Liste_Laenge_Personenkonten);

                    // On failure the analysis stops here, and the saved dtb_mandant2.csv data is
                    // not merged.
                    if (!ms.Result)
                    {
                        ms.Mandantennummer = string.Empty;
                        liste_Mandantenstamm.Add(ms);
                        return liste_Mandantenstamm;
                    }

                    if (!string.IsNullOrEmpty(ms.LaengePersonenkonten))
                    {
                        ms.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    FileName_Kreditoren.Clear();
                    Liste_Kreditoren.Clear();

                    FileName_Debitoren.Clear();
                    Liste_Debitoren.Clear();

                    Liste_Laenge_Personenkonten.Clear();

                    FileName_Sachkonten.Clear();
                    Liste_Sachkonten.Clear();
                }
                catch (Exception)
                {
                }

                #endregion
            }

            #region Mandantenstamm gespeicherte Mandanten vorhanden

            // Runs after both branches above, unless one of them has already returned, so
            // previously saved Mandant data is merged whenever a dtb_mandant2.csv exists anywhere
            // below PathZeitraum.
            var file_Mandantenstamm_Gespeichert = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (file_Mandantenstamm_Gespeichert.Count > 0)
            {
                ms.MandantenstammGespeichert(ms, file_Mandantenstamm_Gespeichert);
            }

            #endregion    

            liste_Mandantenstamm.Add(ms);

            return liste_Mandantenstamm;
        }

        /// <summary>
        /// Runs the import. It first locates the source files, then builds the column maps, and
        /// only then reads the data, because every reader looks up its columns in those maps. The
        /// readers run in a fixed order: Sachkonten, Debitoren, Kreditoren, then bookings. A file
        /// is read only if it was found and its checkbox in faktoren is set.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string Path_Sachkonten = string.Empty;
            string Path_Personenkonten_Debitoren = string.Empty;
            string Path_Personenkonten_Kreditoren = string.Empty;
            string Path_Kontoblatt = string.Empty;

            // Abruf der Namen der Datein die im Quellordner liegen
            foreach (var Datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                // If the same file name occurs in several subfolders, the last one enumerated
                // overwrites the earlier paths.
                file = new FileInfo(Datei);

                string FileName = file.Name.ToLower();

                if (FileName.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        Path_Sachkonten = file.FullName;
                    }
                }
                else if (FileName.Equals("personenkonten_debitoren.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        Path_Personenkonten_Debitoren = file.FullName;
                    }
                }
                else if (FileName.Equals("personenkonten_kreditoren.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        Path_Personenkonten_Kreditoren = file.FullName;
                    }
                }
                else if (FileName.Equals("kontoblatt.csv"))
                {
                    // Bookings are taken from kontoblatt.csv; the journal file that CanConvert
                    // requires is not read here.
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Kontoblatt = file.FullName;
                    }
                }
            }

            // Must run before the readers. It replaces all four column maps, so a missing or
            // unreadable index.xml leaves them empty, and the readers then skip every row because
            // the "Konto" or "Kto-Nr" lookup fails.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(Path_Sachkonten))
            {
                Sachkonten(Path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            if (!string.IsNullOrEmpty(Path_Personenkonten_Debitoren))
            {
                Debitorenstamm(Path_Personenkonten_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            if (!string.IsNullOrEmpty(Path_Personenkonten_Kreditoren))
            {
                Kreditorenstamm(Path_Personenkonten_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(Path_Kontoblatt))
            {
                BuchungenKontenblatt(Path_Kontoblatt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Builds, for each of the four tables, a map from column name to column position, using
        /// the field list that index.xml gives per table. The positions are later used as indexes
        /// into the split CSV rows, so they must follow the field order in index.xml.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            string index = "index.xml";

            List<string> CheckIndex = new List<string>();

            // index.xml is looked up next to the first kontoblatt.csv found. If no such file
            // exists, nothing further happens and all four maps stay empty without any message.
            CheckIndex = Directory.EnumerateFiles(faktoren.Path_Import, "*kontoblatt.csv".ToLower(), SearchOption.AllDirectories).ToList();

            if (CheckIndex.Count > 0)
            {
                // A DirectoryInfo built from a file path is used only for its Parent, which is the
                // folder holding that file.
                DirectoryInfo PathImport = new DirectoryInfo(CheckIndex.First());
                PathImport = PathImport.Parent;

                if (File.Exists(Path.Combine(PathImport.FullName, index)))
                {
                    var _document = new XmlDocument();
                    _document.XmlResolver = null;
                    try
                    {
                        _document.Load(Path.Combine(PathImport.FullName, index));

                        // Tables are matched by their URL text. Each check uses Contains, so a URL
                        // only has to include the file name; the four names do not contain one
                        // another.
                        foreach (XmlNode tabelle in _document.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv"))
                            {
                                // The children of VariableLength are taken in document order as
                                // the CSV columns; position i counts only the fields that are
                                // added.
                                XmlNode Alpha = tabelle.SelectSingleNode("VariableLength");

                                try
                                {
                                    // A field without a Name child is skipped before i is
                                    // incremented, and a repeated name is ignored, so neither of
                                    // them moves the positions of later fields.
                                    int i = 0;

                                    foreach (XmlNode Feld in Alpha.ChildNodes)
                                    {
                                        Datenfeld datenFeld = new Datenfeld();

                                        try
                                        {
                                            datenFeld.Feld = Feld.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenFeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // A table without a VariableLength node makes Alpha null, and
                                    // the resulting exception only skips that table.
                                    continue;
                                }
                            }

                            // Same mapping as for sachkonten.csv, stored in Dict_Debitoren.
                            if ((tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten_debitoren.csv"))
                            {
                                XmlNode Alpha = tabelle.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode Feld in Alpha.ChildNodes)
                                    {
                                        Datenfeld datenFeld = new Datenfeld();

                                        try
                                        {
                                            datenFeld.Feld = Feld.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenFeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same mapping, stored in Dict_Kreditoren.
                            if ((tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten_kreditoren.csv"))
                            {
                                XmlNode Alpha = tabelle.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode Feld in Alpha.ChildNodes)
                                    {
                                        Datenfeld datenFeld = new Datenfeld();

                                        try
                                        {
                                            datenFeld.Feld = Feld.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenFeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same mapping for the booking table, stored in Dict_Buchungen.
                            if ((tabelle.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontoblatt.csv"))
                            {
                                XmlNode Alpha = tabelle.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;

                                    foreach (XmlNode Feld in Alpha.ChildNodes)
                                    {
                                        Datenfeld datenFeld = new Datenfeld();

                                        try
                                        {
                                            datenFeld.Feld = Feld.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenFeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenFeld.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex1)
                    {
                        // Shown when loading or walking index.xml throws. Tables already mapped
                        // stay in their dictionaries, and DatenEinlesen still goes on to call the
                        // readers.
                        MessageBox.Show(ex1.Message + "\r\n" + "\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n" + "\r\n" + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // The folder of the first kontoblatt.csv has no index.xml, so all four maps
                    // stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                CheckIndex.Clear();
            }
        }

        /// <summary>
        /// Reads sachkonten.csv into Sachkonto entries and, for numbers with a dot, also into
        /// Unterkonto entries. Afterwards it removes duplicates and sorts both lists numerically by
        /// account number.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row arrives split on ";", and cells still carry their quotes, which are
            // stripped field by field below.
            List<string[]> Liste_Sachkonten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int x = 0;

            foreach (string[] ArrayKonten in Liste_Sachkonten)
            {
                // x counts every row handled so far and is passed to ErrorResult to identify the
                // failing row.
                x++;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                int index = 0;

                try
                {
                    // Each account is dated to the start of the fiscal year and assigned the new
                    // Mandant number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    sachkonto.TypKonto = "S";

                    // A row is skipped if the "Konto" column is not mapped at all; without this
                    // column no account can be built.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Konto", out index))
                    {
                        sachkonto.AltKonto = ArrayKonten[index].Replace("\"", "");
                        double Auswertung_Nummer;

                        // Normalises the old number, for example "0001800" becomes "1800", before
                        // it goes through the chart-of-accounts conversion.
                        if (double.TryParse(sachkonto.AltKonto, out Auswertung_Nummer))
                        {
                            sachkonto.AltKonto = Auswertung_Nummer.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double result;
                        // A non-numeric result means the conversion failed. Without a chart change
                        // the account is flagged and kept in the static hint list for review; with
                        // a chart change it is dropped without notice.
                        if (!double.TryParse(sachkonto.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out index))
                    {
                        sachkonto.KURZBEZ = ArrayKonten[index].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = ArrayKonten[index].Replace("\"", "");
                    }

                    // A converted number such as "1800.01" is split: the part before the dot
                    // becomes the account, and the part after the dot becomes an Unterkonto that
                    // carries the name.
                    string[] People = sachkonto.KONTO.Split('.');

                    if (People.Length > 1)
                    {
                        sachkonto.KONTO = People[0];

                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, People[1], sachkonto.BEZEICHNUNG, People[0]);

                        // Once the name has moved to the Unterkonto, the main account is stored
                        // without a name.
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";

                    }

                    double Kontonummer;
                    // Only numeric numbers are extended; Sachkonto_Nummern_Erweitern receives the
                    // whole account together with faktoren.
                    if (double.TryParse(sachkonto.KONTO, out Kontonummer) == true)
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontoart", out index);

                    // The account is added even when it has just been split into an Unterkonto.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                    // The Unterkonto is added only when it carries "UK" in SATZARTUKTO; an
                    // untouched instance is discarded.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult is given the exception and the row number. "OK" skips the row;
                    // any other answer leaves the method at once, which also skips the
                    // deduplication and sorting below.
                    if (sachkonto.ErrorResult(ex, x).ToString() == "OK")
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

            // Distinct relies on Sachkonto's own equality, so which entries count as duplicates
            // depends on that type.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Sorting converts every KONTO to Int64, so each entry in the list must hold a whole
            // number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Unterkonten are ordered by main account first and then by their own number, for
            // example 1800/1, 1800/2, 1810/1.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads personenkonten_debitoren.csv into Personenkonto entries. The account number is
        /// converted, optionally multiplied, and checked against the new debitor range; name,
        /// address and tax fields are then taken from the mapped columns.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Debitoren = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int x = 0;
            foreach (string[] ArrayKonten in Liste_Debitoren)
            {
                x++;

                Personenkonto personenkonto = new Personenkonto();

                int index = 0;

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Rows are skipped when no "Konto" column is mapped; all other columns are
                    // optional.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Konto", out index))
                    {
                        personenkonto.AltKonto = ArrayKonten[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(personenkonto.AltKonto, out result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }

                        // Conversion depends on faktoren.KrWechselAktiv in the same way as for
                        // Sachkonten.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric result is treated as in Sachkonten: it is flagged and
                        // listed without a chart change, and dropped with one.
                        if (!double.TryParse(personenkonto.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }

                            continue;
                        }
                        else
                        {
                            
                            #region Multiplikator

                            // Only factors above 1 apply. Example: account 10001 with factor 10
                            // becomes 100010; the product is formed in Int64.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The checked number is the final one after multiplication, and it
                            // must lie within Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren, both
                            // bounds included.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Out of range: "OK" lists the account for review and skips it;
                                // any other answer stops the debitor import at once and leaves the
                                // list unsorted.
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

                            #endregion
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // Both the short and the long name come from the "Nachname" column.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nachname", out index)) // Neue Version ist Nachname !!!
                    {
                        personenkonto.KURZBEZ = ArrayKonten[index].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;

                        // An empty name is replaced by the fixed text "automatische Anlage", so
                        // the account always has a name.
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Straße", out index))
                    {
                        personenkonto.STRASSE = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Postleitzahl", out index))
                    {
                        personenkonto.PLZ = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out index))
                    {
                        personenkonto.ORT = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out index))
                    {
                        // Every "DE" in the value is replaced by "D", for example "DE" becomes "D"
                        // and "DEU" becomes "DU". The raw value is kept as the ISO code only when
                        // it has exactly two characters.
                        personenkonto.LAND = ArrayKonten[index].Replace("\"", "").Replace("DE", "D");

                        if (ArrayKonten[index].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = ArrayKonten[index].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Steuernummer", out index))
                    {
                        personenkonto.STEUERNUMMER = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USt-ID-Nr.", out index))
                    {
                        personenkonto.USTID = ArrayKonten[index].Replace("\"", "");
                    }

                    // The entry is added only after all mapped fields have been read; an exception
                    // in any field routes the row to ErrorResult instead.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, x).ToString() == "OK")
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

            // Ordered numerically by KONTO, which every entry reaching this point holds as a whole
            // number.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Same process as Debitorenstamm, but it uses Dict_Kreditoren, checks against the
        /// Kreditoren range and fills ListeStammKreditoren.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Kreditoren = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int x = 0;

            foreach (string[] ArrayKonten in Liste_Kreditoren)
            {
                x++;

                Personenkonto personenkonto = new Personenkonto();

                int index = 0;

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Konto", out index))
                    {
                        personenkonto.AltKonto = ArrayKonten[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(personenkonto.AltKonto, out result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                        else
                        {
                            
                            #region Multiplikator

                            // Example: 70001 with factor 10 becomes 700010, which must then lie in
                            // the Kreditoren range.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Out of range: "OK" lists and skips the account; any other answer
                                // stops the import and skips the sorting.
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

                            #endregion
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nachname", out index)) // Neue Version ist Nachname !!!
                    {
                        personenkonto.KURZBEZ = ArrayKonten[index].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;

                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Straße", out index))
                    {
                        personenkonto.STRASSE = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Postleitzahl", out index))
                    {
                        personenkonto.PLZ = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out index))
                    {
                        personenkonto.ORT = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out index))
                    {
                        // Same country handling as for Debitoren: "DE" becomes "D", and only
                        // two-character raw values are stored as the ISO code.
                        personenkonto.LAND = ArrayKonten[index].Replace("\"", "").Replace("DE", "D");

                        if (ArrayKonten[index].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = ArrayKonten[index].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Steuernummer", out index))
                    {
                        personenkonto.STEUERNUMMER = ArrayKonten[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USt-ID-Nr.", out index))
                    {
                        personenkonto.USTID = ArrayKonten[index].Replace("\"", "");
                    }

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, x).ToString() == "OK")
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

            // Numeric ordering by KONTO, as for Debitoren.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads kontoblatt.csv into Buchung entries. For each row it resolves the account, the
        /// dates and the amount, then chooses the counter account and the key depending on the
        /// Buchungssymbol. The list is left in file order; SortNumber carries the Belegnummer.
        /// </summary>
        private void BuchungenKontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Buchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int x = 0;

            foreach (string[] ArrayBuchungen in Liste_Buchungen)
            {
                x++;
                int index = 0;

                Buchung buchung = new Buchung();
                // A fresh Unterkonto per row is handed to Ermitteln_Konto together with the
                // booking.
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;


                    // Rows are skipped when no "Kto-Nr" column is mapped, since no account can be
                    // resolved without it.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kto-Nr", out index))
                    {
                        buchung.AltKonto = ArrayBuchungen[index].Replace("\"", "");
                        buchung.AltKonto = ArrayBuchungen[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(buchung.AltKonto, out result))
                        {
                            buchung.AltKonto = result.ToString();
                        }

                        bool result_2 = false;
                        double Number;

                        // The skip list is checked against the number without leading zeros when
                        // it is numeric, for example "0001800" becomes "1800", and otherwise
                        // against the raw text. Listed accounts drop the whole row.
                        if (double.TryParse(buchung.AltKonto, out Number))
                        {
                            result_2 = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            result_2 = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (result_2)
                        {
                            continue;
                        }

                        // Ermitteln_Konto may mark the booking as Abgelehnt; such rows are moved
                        // to the static hint list instead of the import.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // The old counter account is kept only as text and is also copied into a free
                    // field. GEGENKONTO itself is set later from faktoren, not from this column.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKto-Nr", out index))
                    {
                        buchung.AltGegenkonto = ArrayBuchungen[index].Replace("\"", "");
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg-Dat", out index))
                    {
                        buchung.BELEGDATUM = ArrayBuchungen[index].Replace("\"", "");
                        // Convert.ToDateTime parses with the current culture. An unparsable date
                        // throws, and the row goes to ErrorResult.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        // The booking date is the document date; the fiscal-year month, calendar
                        // month and year are all derived from it.
                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;

                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg", out index))
                    {
                        buchung.BELEGNR = ArrayBuchungen[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                    {
                        // Semicolons are removed from the text, in addition to quotes.
                        buchung.BUCHUNGSTEXT = ArrayBuchungen[index].Replace("\"", "").Replace(";", string.Empty);

                        // Rows whose text contains "automatische umbuchung" in any letter case are
                        // left out of the import.
                        if (buchung.BUCHUNGSTEXT.ToLower().Contains("automatische umbuchung"))
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchung-Soll", out index))
                    {
                        if (!string.IsNullOrEmpty(ArrayBuchungen[index].Replace("\"", "")))
                        {
                            buchung.BetragSoll = Convert.ToDouble(ArrayBuchungen[index].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchung-Haben", out index))
                    {
                        if (!string.IsNullOrEmpty(ArrayBuchungen[index].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(ArrayBuchungen[index].Replace("\"", ""));
                        }
                    }

                    // Debit minus credit, rounded to two places. Example: Soll 100.50 and Haben 0
                    // give 100.5, while Soll 0 and Haben 20 give -20.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    // Rows whose amounts cancel out, or which have no amount at all, are dropped.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    // Without a mapped "Buchungssymbol" column, neither BUCHUNGSSL nor GEGENKONTO
                    // is set here.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungssymbol", out index))
                    {
                        // Any symbol containing "eb", in any letter case, is handled as a
                        // Saldovortrag row. Its amount moves to BetragSaldovortrag and the debit
                        // and credit amounts are cleared.
                        if (ArrayBuchungen[index].Replace("\"", "").ToLower().Contains("eb"))
                        {
                            buchung.KennungEB = ArrayBuchungen[index].Replace("\"", "");
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;

                            buchung.BUCHUNGSSL = "7";

                            // The counter account follows the range of the new account number.
                            // Example: if Sachkonten end at 9999 and Debitoren span 10000 to
                            // 69999, then 1800 uses Neu_Skr_Sv_Sach, 12000 uses Neu_Skr_Sv_Deb,
                            // and anything above the Debitor range uses Neu_Skr_Sv_Kred.
                            if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }
                        }
                        else
                        {
                            // Every other booking gets key "4" and posts against the fixed
                            // Verrechnungskonto from faktoren.
                            buchung.BUCHUNGSSL = "4";
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                    }

                    // The Belegnummer is copied into SortNumber so the bookings can later be
                    // ordered by document number.
                    buchung.SortNumber = buchung.BELEGNR;

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, x).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Only the parsed rows are released; ListeBuchung keeps all bookings that were read.
            Liste_Buchungen.Clear();
        }
    }
}
