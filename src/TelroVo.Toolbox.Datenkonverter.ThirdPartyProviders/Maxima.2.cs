/*
 * Reads a semicolon-separated Maxima export into the converter's shared import lists. CanConvert
 * recognises the export by its file names, and MandantenstammAusWirtschaftsjahr derives client
 * master data, the year and account-number lengths from one year's folder tree. DatenEinlesen then
 * finds the selected files and runs the person-account, general-ledger, posting and balance
 * readers in that order. The readers share kontenrahmen_Alt, whose skip dictionary is filled
 * first, partly by PersonenkontenStamm, so that Buchungen and Salden can drop rows on those
 * accounts. Postings are booked against the configured clearing account, and opening balances from
 * the balance list can become extra postings.
 */
using System;
using System.IO;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using System.Text;
using System.Linq.Expressions;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. Most properties below are fixed answers that tell the caller
    /// which import areas and options this provider offers.
    /// </summary>
    class Maxima : IThirdPartyProvider
    {
        /// <summary>
        /// Code page 1252 (Windows Western European) is used for every file this class reads, in
        /// detection and in conversion. The public setter lets a caller replace it before reading.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public string Aufbereitungsart
        {
            // Names the preparation mode. This matches Buchungen, which books every posting
            // against faktoren.Neu_Skr_VerrechnungsKonto instead of the exported counter account.
            get => "Verrechnungskonto";
        }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung
        {
            get => true;
        }
        public bool Steuerschluessel_Verwaltung
        {
            get => false;
        }
        /// <summary>
        /// Asset accounting, OP lists and document preparation are reported as unavailable, which
        /// fits DatenEinlesen: it looks only for the master, posting and balance files.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get => false;
        }
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get => false;
        }
        public bool chk_Buchungen_Enabled
        {
            get => true;
        }
        public bool chk_Buchungen_Checked
        {
            get => true;
        }
        public bool chk_Debitoren_Enabled
        {
            get => true;
        }
        public bool chk_Debitoren_Checked
        {
            get => true;
        }
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get => true;
        }
        public bool chk_Finanzbuchhaltung_Checked
        {
            get => true;
        }
        public bool chk_Kreditoren_Enabled
        {
            get => true;
        }
        public bool chk_Kreditoren_Checked
        {
            get => true;
        }
        /// <summary>
        /// Mandant is the one area reported as checked while not enabled.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get => false;
        }
        public bool chk_Mandant_Checked
        {
            get => true;
        }
        public bool chk_OpListen_Enabled
        {
            get => false;
        }
        public bool chk_OpListen_Checked
        {
            get => false;
        }
        public bool chk_Sachkonten_Enabled
        {
            get => true;
        }
        public bool chk_Sachkonten_Checked
        {
            get => true;
        }
        public bool chk_SaldenListen_Enabled
        {
            get => true;
        }
        public bool chk_SaldenListen_Checked
        {
            get => true;
        }
        public bool Dokumente_Aufbereiten
        {
            get => false;
        }
        public bool FreieFelder
        {
            get => true;
        }
        public bool skipKonten_Standard
        {
            get => false;
        }
        /// <summary>
        /// All prefix options are off and both prefix values are 0, so no account prefix is offered
        /// for this provider.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get => false;
        }
        public bool Praefix_Chk_Ersetzen_Checked
        {
            get => false;
        }
        public bool Praefix_Chk_Voranstellen_Checked
        {
            get => false;
        }
        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get => false;
        }
        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get => false;
        }
        public int Praefix_Txt_Debitoren_Value
        {
            get => 0;
        }
        public int Praefix_Txt_Kreditoren_Value
        {
            get => 0;
        }
        public string NameDerKlasse
        {
            // The class does not override ToString, so this yields the namespace-qualified type
            // name. Callers take the part after the last dot, which gives "Maxima".
            get => ToString();
        }
        /// <summary>
        /// Recognises the export only by file names. The content of the files is never opened here.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            //Pruefung Buchungen
            string check_1 = "kontobuchungen";
            string check_2 = "sachkontenstamm";
            string check_3 = "mvz-susaverkehrszahlen";
            string check_4 = "index.xml";
            bool results_1 = false;
            bool results_2 = false;
            bool results_3 = false;
            bool results_4 = false;

            // Each name is lower-cased before testing. The first three markers may appear anywhere
            // in a name, but index.xml must be the whole name. Example: "Kontobuchungen_2021.txt"
            // sets results_1 and nothing else.
            foreach (var path in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(path);
                if (fi.Name.ToLower().Contains(check_1))
                {
                    results_1 = true;
                }
                if (fi.Name.ToLower().Contains(check_2))
                {
                    results_2 = true;
                }
                if (fi.Name.ToLower().Contains(check_3))
                {
                    results_3 = true;
                }
                if (fi.Name.ToLower().Equals(check_4))
                {
                    results_4 = true;
                }
            }

            // All four markers must have been seen, in any files and in any order. An empty list
            // returns false.
            if (results_1 == true && results_2 == true && results_4 == true && results_3 == true)
            {
                return true;
            }
            return false;
        }
        public List<string> EmbeddedProvider()
        {
            // A new one-element list is built on each call, and SetControls matches provider names
            // against it.
            List<string> list = new List<string>();
            list.Add("Maxima");
            return list;
        }
        public bool SetControls(string ProviderName)
        {
            bool boolScheck1 = false;

            EmbeddedProvider();

            // The comparison is exact and case-sensitive, so only the name "Maxima" returns true.
            foreach(string providerListe in EmbeddedProvider())
            { 
                if (providerListe == ProviderName)
                {
                    boolScheck1 = true;
                    break;
                }
            }
            return boolScheck1;
        }
        /// <summary>
        /// Builds one Mandantenstamm for the year folder PathZeitraum and returns it in a
        /// one-element list. Failures are signalled through an empty Mandantennummer and, on some
        /// paths, Result false rather than through exceptions. Most parsing blocks catch and ignore
        /// their exceptions, so any field they could not read keeps its default.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse Analyse = new Analyse();

            List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();
            new List<string>();
            StringReader strRead;
            FileInfo File;
            Mandantenstamm Mandantenstamm = new Mandantenstamm();
            List<string> AnzahlJahre = new List<string>();
            List<string> ProviderMandantenstammAlleJahre = new List<string>();
            List<int> lstMandantengesamt = new List<int>();
            List<int> lstPersonengesamtDebitoren = new List<int>();
            List<int> lstPersonengesamtKreditoren = new List<int>();

            // In manual mode Analyse checks the folder for ProviderName, and the method then goes
            // by Mandantenstamm.Result. Any other mode treats the folder as valid.
            if (ErkennungArt == "manuell")
            {
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
            }
            else
            {
                Mandantenstamm.Result = true;
            }

            if (Mandantenstamm.Result == false)
            {
                // If the check failed and the error result is "OK", the client comes back with an
                // empty number. Any other result falls through to the end, and the unfilled
                // Mandantenstamm is returned there.
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm.Mandantennummer = string.Empty;

                    MandantenstammListe.Add(Mandantenstamm);
                    return MandantenstammListe;
                                    
                }
            }
            else
            {
                // Only one year may be present. More than one index_xml*.txt file anywhere below
                // the folder ends the method with Result false and an empty client number.
                AnzahlJahre = Directory.EnumerateFiles(PathZeitraum, "index_xml*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                if(AnzahlJahre.Count >1)
                {
                    //Fehlermeldung!
                    Mandantenstamm.Error_AnzahlJahre_Result(AnzahlJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    AnzahlJahre.Clear();
                    Mandantenstamm.Mandantennummer = string.Empty;
                    Mandantenstamm.Result = false;

                    MandantenstammListe.Add(Mandantenstamm);
                    return MandantenstammListe;
                }

                // Only the first mandantendaten*.txt found is used, both for the folder name and
                // for the client line.
                ProviderMandantenstammAlleJahre = Directory.EnumerateFiles(PathZeitraum, "mandantendaten*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                if (ProviderMandantenstammAlleJahre.Count > 0)
                {
                    // The path belongs to a file, so Parent is the folder that holds it and
                    // Parent.Parent is the folder above that. That folder's name carries the year
                    // and client number, separated by underscores. Example: "Export_2021_1234"
                    // gives Jahr "2021" and Mandantennummer "1234". With fewer than three parts
                    // both stay unset.
                    DirectoryInfo parentDirectory = new DirectoryInfo(ProviderMandantenstammAlleJahre.First());

                    //Jahr und Mandantennummer aus des Ordners holen
                    string[] test = parentDirectory.Parent.Parent.Name.Split('_');
                    if (test.Length > 2)
                    {
                        Mandantenstamm.Jahr = test[1];
                        Mandantenstamm.Mandantennummer = test[2];
                    }
                }

                #region mandantendaten*.txt

                // Only the first line of the file is parsed. Without a file the list holds one
                // empty string, and File below is null.
                List<string> content = ProviderMandantenstammAlleJahre.Count > 0 ? System.IO.File.ReadLines(ProviderMandantenstammAlleJahre.First(), encoding).ToList() : new List<string> { string.Empty };

                File = ProviderMandantenstammAlleJahre.Count > 0 ? new FileInfo(ProviderMandantenstammAlleJahre.First()) : null;

                string[] data;
                // The line is parsed first with quoted fields. If that throws, it is parsed again
                // with quotes read as ordinary characters.
                try
                {
                    strRead = new StringReader(content.FirstOrDefault());
                    TextFieldParser parser = new TextFieldParser(strRead);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    data = parser.ReadFields();
                    parser.Dispose();
                    strRead.Dispose();
                    strRead = null;
                }
                catch (Exception ex)
                {
                    strRead = new StringReader(content.FirstOrDefault());
                    TextFieldParser parser = new TextFieldParser(strRead);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    data = parser.ReadFields();
                    parser.Dispose();
                    strRead.Dispose();
                    strRead = null;
                }
                try
                {
                    // Without a mandantendaten file, File is null and this first access throws, so
                    // the empty catch leaves every field of this block unset. A line with too few
                    // fields stops at the first missing index, and the fields assigned before it
                    // are kept.
                    Mandantenstamm.PathOriginalFibu = File.DirectoryName;
                    Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                    // Column 1 fills both Name1 and Kurzbezeichnung, column 2 Name2 and column 3
                    // the street.
                    Mandantenstamm.Name1 = data[1];
                    Mandantenstamm.Name2 = data[2];
                    Mandantenstamm.Kurzbezeichnung = data[1];
                    Mandantenstamm.Strasse = data[3];

                    // Column 4 holds postcode and town and is split at the first space only.
                    // Example: "12345 Neustadt am See" gives Plz "12345" and Ort "Neustadt am
                    // See". Without a space, both stay unset.
                    string[] split = data[4].Split(new Char[] { ' ' }, 2);

                    if (split.Length == 2)
                    {
                        Mandantenstamm.Plz = split[0];
                        Mandantenstamm.Ort = split[1];
                    }

                    Mandantenstamm.Telefon1 = data[5];
                    Mandantenstamm.Fax = data[6];

                    Mandantenstamm.Email = data[7];
                    
                    // The financial-year dates are built only when Jahr from the folder name is
                    // numeric. Column 9 supplies day and month. Example: "01.01" with Jahr "2021"
                    // gives WjBeginn "01.01.2021", and WjEnde is fixed to 31 December of that
                    // year.
                    if (Int32.TryParse(Mandantenstamm.Jahr, out int defaultbuchungsjahr)) {
                        Mandantenstamm.WjBeginn = data[9] + '.' + Mandantenstamm.Jahr;
                        Mandantenstamm.WjEnde   = "31.12." + Mandantenstamm.Jahr;
                    } 

                    // Column 8 is not read. Columns 10 and 11 give the VAT id and the tax number.
                    Mandantenstamm.UstID = data[10];
                    Mandantenstamm.SteuerNummer = data[11];
                }
                catch (Exception ex)
                {
                }

                #endregion

                #region Mandantenstamm, Sachkonten, Debitoren, Kreditoren

                try
                {
                    //Bankkonto
                    List<string> IndexBanken = new List<string>();
                    List<string> SachkontenListe = new List<string>();

                    // Bank, cash-transit and cash accounts are looked up by name in the first
                    // sachkontenstamm*.txt found.
                    IndexBanken = Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (IndexBanken.Count > 0)
                    {
                        // Index 2 is the name column being searched, and index 1 is the number
                        // column that is taken.
                        int ersteSpalteMitBank = 2;
                        int zweiteSpalteMitBank = 1;


                        string BankkontoStr = string.Empty;
                        string Bankkonto_2Str = string.Empty;
                        string GeldtransitkontoStr = string.Empty;
                        string KasseStr = string.Empty;

                        string KreditorenVon = string.Empty;
                        string KreditorenBis = string.Empty;
                        string StellenMitSokoArray = string.Empty;

                        SachkontenListe = System.IO.File.ReadAllLines(IndexBanken[0], encoding).ToList();

                        //Bankkonto
                        for (int row = 0; row < SachkontenListe.Count(); row++)
                        {
                            // The first account whose name starts with "bank" (case-insensitive)
                            // wins; later bank accounts are not considered. A line with fewer than
                            // three fields is passed over.
                            if (SachkontenListe[row].Split(';').Length > ersteSpalteMitBank && SachkontenListe[row].Split(';')[ersteSpalteMitBank].Replace("\"", string.Empty).ToLower().StartsWith("bank") == true)
                            {
                                BankkontoStr = SachkontenListe[row].Split(';')[zweiteSpalteMitBank].Replace("\"", string.Empty);
                                // Converting through Int64 drops leading zeros, e.g. "01200"
                                // becomes "1200". A non-numeric number throws, and the outer catch
                                // then skips SkrParameter and the length marker.
                                BankkontoStr = Convert.ToString(Convert.ToInt64(BankkontoStr));
                                break;
                            }
                        }

                        //Geldtransit
                        for (int row = 0; row < SachkontenListe.Count(); row++)
                        {
                            // Uses the same first-match rule as the bank search, here for names
                            // starting with "geldtransit". With no match, the string stays empty.
                            if (SachkontenListe[row].Split(';').Length > ersteSpalteMitBank && SachkontenListe[row].Split(';')[ersteSpalteMitBank].Replace("\"", string.Empty).ToLower().StartsWith("geldtransit") == true)
                            {
                                GeldtransitkontoStr = SachkontenListe[row].Split(';')[zweiteSpalteMitBank].Replace("\"", string.Empty);
                                GeldtransitkontoStr = Convert.ToString(Convert.ToInt64(GeldtransitkontoStr));
                                break;
                            }
                        }

                        //Kasse
                        for (int row = 0; row < SachkontenListe.Count(); row++)
                        {
                            // Uses the same first-match rule for names starting with "kasse".
                            if (SachkontenListe[row].Split(';').Length > ersteSpalteMitBank && SachkontenListe[row].Split(';')[ersteSpalteMitBank].Replace("\"", string.Empty).ToLower().StartsWith("kasse") == true)
                            {
                                KasseStr = SachkontenListe[row].Split(';')[zweiteSpalteMitBank].Replace("\"", string.Empty);
                                KasseStr = Convert.ToString(Convert.ToInt64(KasseStr));
                                break;
                            }
                        }

                        // The second bank account and the last three arguments are always passed
                        // as empty strings from here. Only the three searched values can carry a
                        // number.
                        Mandantenstamm.SkrParameter(Mandantenstamm, BankkontoStr, Bankkonto_2Str, GeldtransitkontoStr, KasseStr, KreditorenVon, KreditorenBis, StellenMitSokoArray);

                        // Marks the general-ledger length as derived. This is reached only when
                        // all three searches finished without an exception.
                        Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    IndexBanken.Clear();
                    SachkontenListe.Clear();
                }
                catch (Exception ex)
                {
                }

                //Debitoren / Kreditoren
                try
                {
                    List<string> PersonenkontenStammdatenPaths = new List<string>();
                    List<string> PersonenkontenListe = new List<string>();
                    // Lengths of person-account numbers are collected from the first matching
                    // master file. The resulting lists feed Personen_Laengen below.
                    PersonenkontenStammdatenPaths = Directory.EnumerateFiles(PathZeitraum, "*debitorenkreditorenstammdaten*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (PersonenkontenStammdatenPaths.Count > 0)
                    {
                        PersonenkontenListe = System.IO.File.ReadAllLines(PersonenkontenStammdatenPaths[0], encoding).ToList();
                        lstMandantengesamt = new List<int>();
                        // Row 0 is passed over as a header, and rows with fewer than two fields
                        // are ignored.
                        for (int i = 1; i < PersonenkontenListe.Count; i++)
                        {

                            if (PersonenkontenListe[i].Split(';').Length < 2) continue;

                            string Kontonummer = PersonenkontenListe[i].Split(';')[1].Replace("\"", string.Empty);

                            // Parsing through double removes leading zeros, e.g. "010005" becomes
                            // "10005" and counts as length 5. A non-numeric number keeps its raw
                            // length.
                            if (Double.TryParse(Kontonummer, out double parsedValue))
                            {
                                Kontonummer = parsedValue.ToString();
                            }

                            // The same length goes into all three lists, so debtors and creditors
                            // are not told apart at this point.
                            lstMandantengesamt.Add(Kontonummer.Length);
                            lstPersonengesamtDebitoren.Add(Kontonummer.Length);
                            lstPersonengesamtKreditoren.Add(Kontonummer.Length);
                        }
                    }
                }
                catch (Exception ex)
                {
                }

                #region Mandanten-Ende

                // Personen_Laengen evaluates the collected lengths. A false Result afterwards ends
                // the method with an empty client number.
                Mandantenstamm.Personen_Laengen(Mandantenstamm, lstPersonengesamtDebitoren, lstPersonengesamtKreditoren, lstMandantengesamt);

                if (Mandantenstamm.Result == false)
                {
                    //Fehlermeldung
                    Mandantenstamm.Mandantennummer = string.Empty;
                    MandantenstammListe.Add(Mandantenstamm);
                    return MandantenstammListe;
                }
                else if(string.IsNullOrEmpty(Mandantenstamm.LaengePersonenkonten) == false)
                {
                    // When a person-account length was found, the minimum, maximum and overall
                    // lengths are normalised through Int64, e.g. "05" becomes "5". Each of them
                    // must hold a number here.
                    Mandantenstamm.Laenge_Debitoren_Min = Convert.ToString(Convert.ToInt64(Mandantenstamm.Laenge_Debitoren_Min));
                    Mandantenstamm.Laenge_Kreditoren_Min = Convert.ToString(Convert.ToInt64(Mandantenstamm.Laenge_Kreditoren_Min));
                    Mandantenstamm.Laenge_Debitoren_Max = Convert.ToString(Convert.ToInt64(Mandantenstamm.Laenge_Debitoren_Max));
                    Mandantenstamm.Laenge_Kreditoren_Max = Convert.ToString(Convert.ToInt64(Mandantenstamm.Laenge_Kreditoren_Max));
                    Mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt64(Mandantenstamm.LaengePersonenkonten));
                    Mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                }
                #endregion


                List<string> FinanzKontowAnlage = new List<string>();

                // The pattern has no wildcard, so it names a single file, searched for in every
                // subfolder. All matches are handed to MandantenstammGespeichert.
                FinanzKontowAnlage = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

                if (FinanzKontowAnlage.Count > 0)
                {
                    Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, FinanzKontowAnlage);
                }

                #endregion

            }

            lstMandantengesamt.Clear();

            MandantenstammListe.Add(Mandantenstamm);
            return MandantenstammListe;
        }

        #region Zum Konvertieren
        /// <summary>
        /// Conversion entry point: finds the export files under faktoren.Path_Import, registers the
        /// accounts to skip, then runs the readers. The order matters. PersonenkontenStamm adds
        /// compression accounts to dictSkipkonten before Buchungen checks that dictionary, and an
        /// abort during the postings stops before the balances are read.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string ImportPathDebitorenKreditoren = string.Empty;
            string ImportPathSachkonten = string.Empty;
            string ImportPathKontobuchungen = string.Empty;
            string ImportPathSaldenlisten = string.Empty;

            #region Paths aus importieren

            // Every .txt file below the import folder is classified by name, and files in any
            // folder whose full path contains "excel" are ignored. When several files match one
            // marker, the one enumerated last wins. For a name containing more than one marker,
            // the order of the else-if chain decides.
            foreach (var path in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                FileInfo fileInfo = new FileInfo(path);
                string importPath = fileInfo.Name.ToLower();

                if (fileInfo.Directory.FullName.ToLower().Contains("excel")) continue;

                if (importPath.Contains("sachkontenstamm"))
                {
                    // A path is stored only when its area is selected in faktoren. An empty path
                    // later means that area's reader is not called.
                    if (faktoren.Chk_Sachkonten)
                    {
                        ImportPathSachkonten = fileInfo.FullName;
                    }
                }
                else if (importPath.Contains("debitorenkreditorenstammdaten"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        ImportPathDebitorenKreditoren = fileInfo.FullName;
                    }
                }
                else if (importPath.Contains("kontobuchungen"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        ImportPathKontobuchungen = fileInfo.FullName;
                    }
                }
                else if (importPath.Contains("mvz-susaverkehrszahlen"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        ImportPathSaldenlisten = fileInfo.FullName;
                    }
                }
            }

            #endregion

            // Scales the four-digit skip accounts to the old chart's account length with the
            // factor 10^(length − 4). Example: length 6 gives 100, so 1234 becomes the key
            // "123400". A length outside 4 to 15 leaves the factor at 0, which turns every scaled
            // key below into "0".
            long MultiplikatorToBringStringsToTheSameMultipleSigns = 0;

            //MultiplikatorLaengen1
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4) MultiplikatorToBringStringsToTheSameMultipleSigns = 1;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5) MultiplikatorToBringStringsToTheSameMultipleSigns = 10;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6) MultiplikatorToBringStringsToTheSameMultipleSigns = 100;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7) MultiplikatorToBringStringsToTheSameMultipleSigns = 1000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8) MultiplikatorToBringStringsToTheSameMultipleSigns = 10000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9) MultiplikatorToBringStringsToTheSameMultipleSigns = 100000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10) MultiplikatorToBringStringsToTheSameMultipleSigns = 1000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11) MultiplikatorToBringStringsToTheSameMultipleSigns = 10000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12) MultiplikatorToBringStringsToTheSameMultipleSigns = 100000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13) MultiplikatorToBringStringsToTheSameMultipleSigns = 1000000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14) MultiplikatorToBringStringsToTheSameMultipleSigns = 10000000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15) MultiplikatorToBringStringsToTheSameMultipleSigns = 100000000000;


            //Skip  Konten
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                // A key is added only when absent, because Dictionary.Add throws on a duplicate.
                // The stored value 0 is not read in this class.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            //Personenkonten
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                // The old debtor and creditor accounts are scaled with the same general-ledger
                // factor as the accounts above.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            //SV
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(Convert.ToInt64("9010") * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                // The fixed numbers 9010 and 9020 are scaled the same way and added to the skip
                // list as well.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(Convert.ToInt64("9010") * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(Convert.ToInt64("9020") * MultiplikatorToBringStringsToTheSameMultipleSigns)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(Convert.ToInt64("9020") * MultiplikatorToBringStringsToTheSameMultipleSigns), 0);
            }

            //Personenkonten
            if (string.IsNullOrEmpty(ImportPathDebitorenKreditoren) == false)
            {
                // Must run before Buchungen, because it adds every compression account it meets to
                // dictSkipkonten.
                PersonenkontenStamm(ImportPathDebitorenKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Sachkonten
            if (string.IsNullOrEmpty(ImportPathSachkonten) == false)
            {
                SachkontenStamm(ImportPathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Buchungen
            if (string.IsNullOrEmpty(ImportPathKontobuchungen) == false)
            {
                Buchungen(ImportPathKontobuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                // When faktoren.Abbruch is set after the postings have been read, the balance list
                // is not read at all.
                if (faktoren.Abbruch == true)
                {
                    return;
                }
            }

            //Saldenlisten
            if (string.IsNullOrEmpty(ImportPathSaldenlisten) == false)
            {
                // Salden can append opening-balance postings to ListeBuchung after the ones added
                // by Buchungen.
                Salden(ImportPathSaldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Turns each row of the debtor/creditor master file into a Personenkonto and files it as a
        /// debtor or creditor according to its new number. zeile counts rows from 1, for error
        /// reports.
        /// </summary>
        private void PersonenkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> results = Faktoren.PrepareData(path, new string[] { ";" },encoding);
            long zeile = 0;
            foreach (string[] splittedLine in results)
            {
                zeile++;
                Personenkonto Personenkonto = new Personenkonto();
                try
                {
                    Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Personenkonto.AltKonto = splittedLine[1].Replace("\"", string.Empty);
                    // Normalises the old number through double, e.g. "010005" becomes "10005", so
                    // conversion sees no leading zeros.
                    if (Double.TryParse(Personenkonto.AltKonto, out double parsedValue))
                    {
                        Personenkonto.AltKonto = parsedValue.ToString();
                    }
                    Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    //Nur Zahlen
                    if (Double.TryParse(Personenkonto.KONTO, out double parsedValue1))
                    {
                        // A multiplier of 0 or 1 leaves the number unchanged. Example: 10005 with
                        // multiplier 10 becomes 100050.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The new number must lie between the first debtor account and the last
                        // creditor account of the new chart. Outside that range the user is asked.
                        // OK lists the account as a hint and skips the row, while any other answer
                        // ends the whole method, including the sorting at its end.
                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (Personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                // The hint list is reached through the type, not through the
                                // thirdPartyProvidersImport instance passed in.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    else
                    {
                        // A non-numeric converted number is always skipped. It is listed as
                        // rejected only when no chart change is active.
                        if (faktoren.KrWechselAktiv == false)
                        {
                            Personenkonto.Abgelehnt = true;

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                        }
                        continue;
                    }

                    // Columns 2 to 9 hold the names, address, country, customer number and VAT id.
                    // Every value has its quotes removed and trailing blanks trimmed, and column 2
                    // fills both BEZEICHNUNG and KURZBEZ.
                    Personenkonto.BEZEICHNUNG = splittedLine[2].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.BEZEICHNUNG2 = splittedLine[3].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.KURZBEZ = splittedLine[2].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.STRASSE = splittedLine[4].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.PLZ = splittedLine[5].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.ORT = splittedLine[6].Replace("\"", string.Empty).TrimEnd();
                    // Replace changes every "DE" in the value, so "DE" becomes "D".
                    Personenkonto.LAND = splittedLine[7].Replace("\"", string.Empty).TrimEnd().Replace("DE", "D");

                    // LandIsoCode takes the untrimmed value when it has at least two characters
                    // once quotes are removed. Otherwise it keeps its default.
                    if (splittedLine[7].Replace("\"", string.Empty).Length >= 2)
                    {
                        Personenkonto.LandIsoCode = splittedLine[7].Replace("\"", string.Empty);
                    }
                        
                    Personenkonto.KUNDENNUMMER = splittedLine[8].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.USTID = splittedLine[9].Replace("\"", string.Empty).TrimEnd();

                    //Verdichtung
                    Personenkonto.VERDICHTKONTO = splittedLine[10].Replace("\"", string.Empty).TrimEnd();
                    // A compression account is added to the skip list the first time it is seen,
                    // so postings on it are skipped by Buchungen. Every compression account is
                    // then converted and extended.
                    if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(Personenkonto.VERDICHTKONTO) == false)
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Personenkonto.VERDICHTKONTO, 0);
                    }
                    Personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    // Convert.ToInt64 needs the converted compression account to be numeric. If it
                    // is not, the row ends in the error handler below.
                    Personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(Personenkonto.VERDICHTKONTO), faktoren);



                    // Columns 11 and 12 are not read. Columns 13 and 14 give IBAN and SWIFT.
                    Personenkonto.IBAN1 = splittedLine[13].Replace("\"", string.Empty).TrimEnd();
                    Personenkonto.SWIFT1 = splittedLine[14].Replace("\"", string.Empty).TrimEnd();

                    // Numbers below the first creditor account are debtors. Example: with
                    // Neu_Skr_Von_Kreditoren 70000, account 10005 gets "D" and 70001 gets "K".
                    if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        Personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Personenkonto);
                    }
                    else
                    {
                        Personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(Personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult receives the exception and the row number. An "OK" result skips
                    // only this row; anything else stops reading the file and skips the sorting.
                    if (Personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            results.Clear();

            // Sorting is numeric, so "9000" comes before "10000". It covers the whole list,
            // including entries added before this call.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Reads the general-ledger master file into ListeStammSachkonten. Sub-accounts, which the
        /// conversion returns in "account.sub" form, go to ListeStammUnterkonten.
        /// </summary>
        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> results = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            long zeile = 0;

            foreach (string[] splittedLine in results)
            {
                zeile++;
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();
                try
                {
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Sachkonto.AltKonto = splittedLine[1].Replace("\"", string.Empty);
                    if (Double.TryParse(Sachkonto.AltKonto, out double parsedValue))
                    {
                        Sachkonto.AltKonto = parsedValue.ToString();
                    }

                    Sachkonto.BEZEICHNUNG = splittedLine[2].Replace("\"", string.Empty).TrimEnd();
                    Sachkonto.KURZBEZ = splittedLine[2].Replace("\"", string.Empty).TrimEnd();

                    // Conversion uses the normalised old number, and column 2 has already been
                    // copied to both name fields.
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);


                    //bei Unterkonto
                    string[] checkunterkonto = Sachkonto.KONTO.Split(new char[] { '.' });
                    // A dotted result such as "1200.5" keeps "1200" as the account and passes "5",
                    // the name and "1200" to UnterkontoSachkontoErmitteln. The ledger account's
                    // own names are then cleared. Parts after a second dot are ignored.
                    if (checkunterkonto.Length > 1)
                    {
                        Sachkonto.KONTO = checkunterkonto[0];
                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, checkunterkonto[1], Sachkonto.BEZEICHNUNG, checkunterkonto[0]);
                        Sachkonto.KURZBEZ = "";
                        Sachkonto.BEZEICHNUNG = "";
                    }

                    //Nur Zahlen
                    if (Double.TryParse(Sachkonto.KONTO, out double parsedValue1))
                    {
                        // Only numeric numbers are extended to the new length. Non-numeric ones
                        // are skipped and listed as rejected when no chart change is active.
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            Sachkonto.Abgelehnt = true;

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto);
                        }
                        continue;
                    }

                    Sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);
                    // The sub-account is kept only when its SATZARTUKTO is "UK". A row without a
                    // dotted number never calls UnterkontoSachkontoErmitteln, so its Unterkonto
                    // keeps its initial value.
                    if (Unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // Same rule as in the other readers: "OK" skips the row, any other result ends
                    // the method before sorting.
                    if (Sachkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {

                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            results.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account and then by sub-account number, both
            // numerically.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }
        /// <summary>
        /// Turns each row of the account postings file into one Buchung against the clearing
        /// account. Rows whose account or counter account is on the skip list, and rows whose
        /// amount is zero, are dropped.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // German culture is used for amounts, where the comma is the decimal separator and the
            // dot groups thousands.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> results = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            long zeile = 0;
            foreach (string[] splittedLine in results)
            {
                zeile++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Column 3 holds the account, normalised through double like the master-data
                    // numbers.
                    buchung.AltKonto = splittedLine[3].Replace("\"", string.Empty);
                    if (Double.TryParse(buchung.AltKonto, out double parsedValue))
                    {
                        buchung.AltKonto = parsedValue.ToString();
                    }

                    // Ermitteln_Konto converts the account and is given the local Unterkonto. A
                    // rejected account goes to the shared hint list, and the row is dropped.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    bool skipkonto = false;
                    // Numeric accounts are looked up as whole numbers, in the same form as the
                    // integer keys built in DatenEinlesen.
                    if (Double.TryParse(buchung.AltKonto, out double parsedvalue1))
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (skipkonto) continue;

                    // Column 6 is the counter account. Free field 1 keeps it raw and free field 2
                    // gets it converted. It is also checked against the skip list, so a posting
                    // whose counter account is skipped, such as a compression account, is dropped.
                    buchung.AltGegenkonto = splittedLine[6].Replace("\"", string.Empty);

                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto; 
                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(buchung.AltGegenkonto, faktoren.KrWechselAktiv);

                    skipkonto = false;
                    if (Double.TryParse(buchung.AltGegenkonto, out double parsedValue1))
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltGegenkonto).ToString());
                    }
                    else
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltGegenkonto);
                    }

                    if (skipkonto) continue;

                    // Column 14 is the financial-year month. Month 0 is counted as month 1, so
                    // such postings are dated in the first month.
                    buchung.WjMonat = Convert.ToInt32(splittedLine[14].Replace("\"", string.Empty));
                    if (buchung.WjMonat == 0) buchung.WjMonat = 1;

                    // The date comes from faktoren.BuchungsMonat as a short date string and is
                    // parsed back for the calendar month and year. Both steps use the current
                    // culture.
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    // Columns 8 and 9 give the two document numbers. Column 5 gives the document
                    // date, which is checked against the posting date.
                    buchung.BELEGNR = splittedLine[8].Replace("\"", string.Empty);
                    buchung.BELEGNR2 = splittedLine[9].Replace("\"", string.Empty);
                    buchung.BELEGDATUM = splittedLine[5].Replace("\"", string.Empty);
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    // Column 19 goes to free field 3 and column 7 becomes the posting text.
                    buchung.BU_FREIESFELD3 = splittedLine[19].Replace("\"", string.Empty).TrimEnd();

                    buchung.BUCHUNGSTEXT = splittedLine[7].Replace("\"", string.Empty);

                    // Cost centres come from columns 28 and 30. Each is mapped through Dict_Kost1
                    // or Dict_Kost2 when a mapping exists, and a result of "0" means none. The
                    // counter-side cost centres copy both values.
                    buchung.KOST1 = splittedLine[28].Replace("\"", string.Empty);
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                    {
                        buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                    }
                    if (buchung.KOST1 == "0") buchung.KOST1 = string.Empty;

                    buchung.KOST2 = splittedLine[30].Replace("\"", string.Empty);
                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                    {
                        buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                    }
                    if (buchung.KOST2 == "0") buchung.KOST2 = string.Empty;

                    buchung.GKOST1 = buchung.KOST1;
                    buchung.GKOST2 = buchung.KOST2;

                    // The signed amount is debit minus credit, rounded to cents. Example: debit
                    // "1.234,50" and credit "0,00" give 1234.5, while "0,00" and "200,00" give
                    // -200.
                    buchung.BetragSoll = Convert.ToDouble(splittedLine[11].Replace("\"", string.Empty), culture);
                    buchung.BetragHaben = Convert.ToDouble(splittedLine[12].Replace("\"", string.Empty), culture);

                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    // Rows whose debit and credit cancel out produce no posting.
                    if (buchung.BETRAG == 0) continue;

                    // BUCHUNGSSL is set to "4", and the counter account is always the clearing
                    // account from faktoren. The exported counter account survives only in the
                    // free fields.
                    buchung.BUCHUNGSSL = "4";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // Same error rule: "OK" skips the row, any other result stops reading
                    // postings.
                    if (buchung.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            results.Clear();
        }
        /// <summary>
        /// Reads the balance list into general-ledger, debtor or creditor balance lists. When
        /// enabled, it also adds an opening-balance posting for each account whose opening balance
        /// is not zero.
        /// </summary>
        private void Salden(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> results = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            long zeile = 0;
            foreach (string[] splittedLine in results)
            {
                zeile++;
                Sachkonto Sachkonto = new Sachkonto();
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    // Balances are dated at the end of the financial year and booked against the
                    // clearing account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.AltKonto = splittedLine[1].Replace("\"", string.Empty).TrimStart();
                    if (Double.TryParse(saldo.AltKonto, out double parsedValue))
                    {
                        saldo.AltKonto = parsedValue.ToString();
                    }

                    // Column 1 is trimmed at the start and converted through Int64, so a
                    // non-numeric account ends in the row error handler.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                    string[] checkunterkonto = saldo.KONTO.Split(new char[] { '.' });
                    // A dotted result keeps only the main account, e.g. "1200.5" becomes "1200".
                    // Sub-account balances are not kept apart.
                    if (checkunterkonto.Length > 1)
                    {
                        saldo.KONTO = checkunterkonto[0];
                    }

                    bool skipkonto = false;
                    if (Double.TryParse(saldo.AltKonto, out double parsedValue1))
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                    }
                    else
                    {
                        skipkonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                    }
                    // Skipped accounts get neither a balance nor an opening-balance posting.
                    if (skipkonto) continue;

                    saldo.BEZEICHNUNG = splittedLine[2].Replace("\"", string.Empty).TrimStart();
                    // Columns 4 and 5 are the opening debit and credit, and columns 6 and 7 the
                    // debit and credit movements of the year. Example: 100 and 40 opening with 30
                    // and 10 movement give EbSaldo 60, JahrBewegung 20 and EndSaldo 80.
                    saldo.EbSoll = Convert.ToDouble(splittedLine[4].Replace("\"", string.Empty), culture);
                    saldo.EbHaben = Convert.ToDouble(splittedLine[5].Replace("\"", string.Empty), culture);
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                    saldo.JvkzSoll = Convert.ToDouble(splittedLine[6].Replace("\"", string.Empty), culture);
                    saldo.JvkZHaben = Convert.ToDouble(splittedLine[7].Replace("\"", string.Empty), culture);
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    //KontoNr erweitern
                    if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        // The old number scaled by Multiplikator_Sachkonten decides the list, not
                        // the converted KONTO. Below the first new debtor account the balance is a
                        // general-ledger balance, below the first creditor account a debtor
                        // balance, and otherwise a creditor balance. Example: old 12000 with
                        // factor 10 is compared as 120000.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }

                    // An opening-balance posting is built only when the opening balance is not
                    // zero and Aufbereitung_Buchungssatz is 0.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 00)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        buchung.AltKonto = saldo.AltKonto;
                        // KONTO is copied after NEU_KontoNummernErweiternKonto has run on the
                        // balance. The posting uses whatever that call left in saldo.KONTO.
                        buchung.KONTO = saldo.KONTO;

                        skipkonto = false;
                        if (Double.TryParse(buchung.AltKonto, out parsedValue1))
                        {
                            skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipkonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }
                        if (skipkonto) continue;

                        buchung.BELEGNR = "SV";

                        // Here the converted number decides the counter account. The
                        // balance-carryforward account for general ledger, debtors or creditors is
                        // chosen by the same range bounds.
                        if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // The posting is dated at the start of the year with BUCHUNGSSL "7" and
                        // carries the signed opening balance. For example, a credit opening
                        // balance of 60 gives an amount of -60.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;

                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Same error rule as the other readers: "OK" skips the row, any other result
                    // ends the method before sorting.
                    if (saldo.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            results.Clear();
            // All three balance lists are re-sorted numerically by KONTO, including entries from
            // earlier calls.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
    }
}
