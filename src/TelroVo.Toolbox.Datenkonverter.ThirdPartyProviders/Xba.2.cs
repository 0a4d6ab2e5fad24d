/*
 * Recognises a GDPdU export made of aofir.csv, aokto.csv, aobzl.csv and index.xml, and turns it
 * into client master data, account master records and journal lines for the converter. CanConvert
 * and SetControls only decide whether this provider applies. MandantenstammAusWirtschaftsjahr
 * reads the client and fiscal year from aofir.csv and derives account number lengths from
 * aokto.csv. DatenEinlesen then runs the import in a fixed order: DatenfelderErmitteln maps column
 * names to positions from index.xml, Matching_ObjectID fills the shared Dict_ObjectID from
 * aokto.csv, Kontenstamm converts the accounts, and Verrechnungskonto_Buchungen converts
 * aobzl.csv. Each journal line is booked against the clearing account or an opening-balance
 * account, not against its own contra account.
 */
using System;
using System.IO;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    using System.Xml;
    using TelroVo.Toolbox.Common.Parameter;

    /// <summary>
    /// Provider whose expression-bodied properties are fixed switches for the conversion dialog,
    /// while the methods do the detection and import; the only instance state used by the import is
    /// encoding and Dict_ObjectID.
    /// </summary>
    internal class Xba : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed to the clearing-account mode, which Verrechnungskonto_Buchungen applies by giving
        /// every line that is not an opening balance the clearing account as contra account.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";
        /// <summary>
        /// These three flags can be set by the caller; every other switch in this block is a
        /// constant.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax-key handling are switched off for this provider.
        /// </summary>
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// Each area has an Enabled/Checked pair of constants; accounts, customers, suppliers,
        /// general ledger and postings are enabled and checked, the client is checked but not
        /// enabled, and asset accounting, open-item lists and balance lists are off.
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
        /// <summary>
        /// Free fields are on; Verrechnungskonto_Buchungen writes the original and the converted
        /// credit-side account into BU_FREIESFELD1 and BU_FREIESFELD2.
        /// </summary>
        public bool FreieFelder => true;
        public bool skipKonten_Standard => true;
        /// <summary>
        /// All prefix options are off, and both prefix values are zero.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// Object.ToString is not overridden here, so this yields the full type name; callers split
        /// it on '.' and keep the last part, e.g.
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Xba" becomes "Xba".
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Returns true only when all four required file names occur among the given paths; only
        /// the file name is compared, lower-cased, so the folder and the case of the name do not
        /// matter, extra files are ignored, and an empty sequence yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            #region Auslesen der mitgegebenen Dateien

            string path_aofir = "aofir.csv";
            string path_aokto = "aokto.csv";
            string path_aobzl = "aobzl.csv";
            string path_indexxml = "index.xml";
            bool Bool_aofir = false;
            bool Bool_aokto = false;
            bool Bool_aobzl = false;
            bool Bool_indexxml = false;

            foreach (string datei in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(datei);

                if (fi.Name.ToLower().Equals(path_aofir))
                    Bool_aofir = true;

                if (fi.Name.ToLower().Equals(path_aokto))
                    Bool_aokto = true;

                if (fi.Name.ToLower().Equals(path_aobzl))
                    Bool_aobzl = true;

                if (fi.Name.ToLower().Equals(path_indexxml))
                    Bool_indexxml = true;
            }

            return Bool_aofir && Bool_aokto && Bool_aobzl && Bool_indexxml;

            #endregion
        }

        /// <summary>
        /// The only provider name this class answers to; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list_provider = new List<string>
            {
                "Xba"
            };
            return list_provider;
        }

        /// <summary>
        /// Exact, case-sensitive comparison, so only "Xba" returns true; any other name, including
        /// "xba", returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var result = false;
            var lstEmb = EmbeddedProvider();
            foreach (var item in lstEmb)
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            return result;
        }

        /// <summary>
        /// Builds a single Mandantenstamm for the folder PathZeitraum, and every return path hands
        /// back a list holding that one object. Its Result and Mandantennummer tell the caller
        /// whether detection failed. The aofir.csv row supplies the name, address and fiscal-year
        /// dates, and aokto.csv supplies the account-number lengths.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName,string PathZeitraum,string ErkennungArt,Faktoren faktoren)
        {
            var analyse = new Analyse();
            List<Mandantenstamm> Liste_Mandantenstamm = new List<Mandantenstamm>();
            FileInfo InfoDate;
            List<string> lines = new List<string>();
            var mandantenstamm = new Mandantenstamm();

            // Only the exact text "manuell" triggers the manual check, whose outcome is then read
            // from mandantenstamm.Result; any other value accepts the folder without checking.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName,PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // A failed check with ErrorResult "OK" returns at once with an empty client number; a
            // failed check with any other answer skips the aofir block and still reaches the
            // dtb_mandant2.csv lookup at the end.
            if (!mandantenstamm.Result && analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                mandantenstamm.Mandantennummer = string.Empty;
                Liste_Mandantenstamm.Add(mandantenstamm);
                return Liste_Mandantenstamm;
            }

            if (mandantenstamm.Result)
            {
                List<string> files_aofir = new List<string>();
                // The search is recursive, so more than one aofir.csv anywhere below PathZeitraum
                // means several fiscal years were exported together; that case is reported and the
                // method returns with Result false.
                files_aofir = Directory.EnumerateFiles(PathZeitraum, "aofir.csv".ToLower(), SearchOption.AllDirectories).ToList();

                if (files_aofir.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(files_aofir.Count, NameDerKlasse.Split('.').Last()).ToString();

                    files_aofir.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Liste_Mandantenstamm.Add(mandantenstamm);
                    return Liste_Mandantenstamm;
                }
               
                // After the count check at most one file remains, so this loop runs once; with no
                // aofir.csv it does not run and nothing is read from the file.
                foreach (string file_aofir in Directory.EnumerateFiles(PathZeitraum, "aofir.csv".ToLower(), SearchOption.AllDirectories))
                {
                    InfoDate = new FileInfo(file_aofir);
                    try
                    {
                        // Reads with Encoding.Default, not with the code page 1252 property used
                        // by the import methods below.
                        lines = File.ReadAllLines(files_aofir.FirstOrDefault(), Encoding.Default).ToList();

                        // Starts at 1 to skip the header row; each data row overwrites the same
                        // fields, so with several rows the last one wins.
                        for (int i = 1; i < lines.Count; i++)
                        {
                            string[] cell = lines[i].Split(';');

                            // Dates arrive as year-month-day; for example "2023-01-01" gives
                            // WjBeginn "01.01.2023" and Jahr "2023". An empty cell keeps the
                            // previous value, and a row with fewer than 13 columns throws into the
                            // catch below, which shows the message and goes on.
                            if (!string.IsNullOrEmpty(cell[1].Replace("\"", string.Empty)))
                            {
                                string[] Wirtschsft_Beginn = cell[1].Replace("\"", string.Empty).Split('-');
                                mandantenstamm.WjBeginnJahr = Wirtschsft_Beginn[0];
                                mandantenstamm.WjBeginnMonat = Wirtschsft_Beginn[1];
                                mandantenstamm.WjBeginnTag = Wirtschsft_Beginn[2];
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                            }
                            if (!string.IsNullOrEmpty(cell[2].Replace("\"", string.Empty)))
                            {
                                string[] Wirtschsft_Ende = cell[2].Replace("\"", string.Empty).Split('-');
                                mandantenstamm.WjEndeJahr = Wirtschsft_Ende[0];
                                mandantenstamm.WjEndeMonat = Wirtschsft_Ende[1];
                                mandantenstamm.WjEndeTag = Wirtschsft_Ende[2];
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }

                            mandantenstamm.Name1 = cell[3].Replace("\"", string.Empty);
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            mandantenstamm.Strasse = cell[4].Replace("\"", string.Empty);
                            mandantenstamm.Plz = cell[5].Replace("\"", string.Empty);
                            mandantenstamm.Ort = cell[6].Replace("\"", string.Empty);
                            mandantenstamm.Telefon1 = cell[7].Replace("\"", string.Empty);
                            mandantenstamm.Telefon1 = cell[7].Replace("\"", string.Empty);
                            mandantenstamm.Fax = cell[8].Replace("\"", string.Empty);
                            mandantenstamm.Email = cell[9].Replace("\"", string.Empty);
                            mandantenstamm.Url = cell[10].Replace("\"", string.Empty);
                            // Slashes are removed from the tax number, so "12/345/67890" becomes
                            // "1234567890".
                            mandantenstamm.SteuerNummer = cell[11].Replace("\"", string.Empty).Replace("/", string.Empty);
                            mandantenstamm.UstID = cell[12].Replace("\"", string.Empty);
                            // The folder of aofir.csv becomes the place where aokto.csv is looked
                            // for next.
                            mandantenstamm.PathOriginalFibu = InfoDate.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;

                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }

                #region Anzeige Kontenrahmen

                // aokto.csv must lie in the same folder as aofir.csv; if it is missing, length
                // detection is skipped silently.
                string file_Kontenplan = Path.Combine(mandantenstamm.PathOriginalFibu, @"aokto.csv");

                if (File.Exists(file_Kontenplan))
                {
                    List<int> StellenSachkontenSachkonten = new List<int>();
                    List<int> StellenPersonenKonten = new List<int>();
                    List<int> StellenPersonenLieferanten = new List<int>();
                    List<string> aokto = new List<string>();

                    aokto = File.ReadAllLines(Path.Combine(mandantenstamm.PathOriginalFibu, @"aokto.csv"), Encoding.Default).ToList();
                    if (aokto.Count > 0)
                    {
                        try
                        {

                            // --> Sachkonten 
                            var index = 2;

                            var index2 = 1;

                            // Only four of these seven values are filled by the scans below; all
                            // seven go to SkrParameter in its own argument order, which differs
                            // from the order declared here.
                            var skr4200bankausweEinzelkonten = string.Empty;
                            var skr4200bankEinzelkonten = string.Empty;
                            var skr3240kassaEinzelkonten = string.Empty;
                            var skr3210forderungenaunllEinzelkonten = string.Empty;
                            var skr3205restlEinzelkonten = string.Empty;
                            var skr3910ubEinzelkonten = string.Empty;
                            var skr3400eigenverbrauchEinzelkonten = string.Empty;

                            // Each scan looks for the first general-ledger account whose name
                            // (column 2) starts with a keyword, and takes its number from column
                            // 1. Customer and supplier accounts (column 3) are excluded. Every
                            // line of the file is examined, including the header row. A
                            // non-numeric number here throws into the catch below, which aborts
                            // length detection.
                            for (int i = 0; i < aokto.Count; i++)
                            {
                                // The & operator evaluates all three conditions on every row, so a
                                // row with fewer than four columns makes ElementAt throw and ends
                                // detection through the catch; the type test here is
                                // case-sensitive, unlike the ToLower test in the person-account
                                // loop.
                                if (aokto[i].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("bank")
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                {
                                    skr4200bankEinzelkonten = aokto[i].Split(';').ElementAt(index2).Replace("\"", string.Empty);
                                    // The Int64 round trip drops leading zeros, e.g. "01200"
                                    // becomes "1200".
                                    skr4200bankEinzelkonten = Convert.ToString(Convert.ToInt64(skr4200bankEinzelkonten));
                                    break;
                                }
                            }
                            for (int i = 0; i < aokto.Count; i++)
                            {
                                if (aokto[i].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("kasse")
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                {
                                    skr3240kassaEinzelkonten = aokto[i].Split(';').ElementAt(index2).Replace("\"", string.Empty);
                                    skr3240kassaEinzelkonten = Convert.ToString(Convert.ToInt64(skr3240kassaEinzelkonten));
                                    break;
                                }
                            }
                            for (int i = 0; i < aokto.Count; i++)
                            {
                                if (aokto[i].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("edv-software")
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                    & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                {
                                    skr3910ubEinzelkonten = aokto[i].Split(';').ElementAt(index2).Replace("\"", string.Empty);
                                    skr3910ubEinzelkonten = Convert.ToString(Convert.ToInt64(skr3910ubEinzelkonten));
                                    break;
                                }
                            }
                            for (int i = 0; i < aokto.Count; i++)
                            {
                                if (aokto[i].Split(';').ElementAt(index).Replace("\"", string.Empty).ToLower().StartsWith("forderungen a. l. l.")
                                  & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                  & aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                {
                                    skr3210forderungenaunllEinzelkonten = aokto[i].Split(';').ElementAt(index2).Replace("\"", string.Empty);
                                    skr3210forderungenaunllEinzelkonten = Convert.ToString(Convert.ToInt64(skr3210forderungenaunllEinzelkonten));
                                    break;
                                }
                            }

                            // SkrParameter works on the scanned account numbers; if it has set
                            // LaengeSachkonten, the length is marked as determined.
                            mandantenstamm.SkrParameter(mandantenstamm, skr4200bankEinzelkonten, skr3210forderungenaunllEinzelkonten, skr4200bankausweEinzelkonten, skr3240kassaEinzelkonten, skr3910ubEinzelkonten, skr3400eigenverbrauchEinzelkonten, skr3205restlEinzelkonten);

                            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                            {
                                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            }

                            // < --Sachkonten

                            // --> Personenkonten 

                            for (int i = 0; i < aokto.Count; i++)
                            {
                                // Customer and supplier accounts are found by the lower-cased type
                                // in column 3, so "Kundenkonto" also matches here.
                                if (aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "kundenkonto"
                                    | aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "lieferantenkonto"
                                    )
                                {
                                    string value = aokto[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                    // Numeric numbers are normalised before measuring, e.g.
                                    // "010001" becomes "10001" with length 5; text that does not
                                    // parse keeps its raw length.
                                    if (double.TryParse(value, out double ergebnis))
                                    {
                                        value = ergebnis.ToString();
                                    }

                                    if (aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower().Equals("kundenkonto"))
                                    {
                                        StellenPersonenKonten.Add(value.Length);
                                    }
                                    else
                                    {
                                        StellenPersonenLieferanten.Add(value.Length);
                                    }

                                    // Despite its name, this list collects the lengths of every
                                    // customer and supplier account together, next to the two
                                    // separate lists.
                                    StellenSachkontenSachkonten.Add(value.Length);
                                }
                            }


                            // Personen_Laengen evaluates the three length lists; if it leaves
                            // Result false, the method returns with an empty client number and
                            // skips the dtb_mandant2.csv lookup.
                            mandantenstamm.Personen_Laengen(mandantenstamm, StellenPersonenKonten, StellenPersonenLieferanten, StellenSachkontenSachkonten);

                            if (!mandantenstamm.Result)
                            {
                                mandantenstamm.Mandantennummer = string.Empty;
                                Liste_Mandantenstamm.Add(mandantenstamm);
                                return Liste_Mandantenstamm;
                            }

                            // Marks the person-account length as determined only when
                            // Personen_Laengen has filled it.
                            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                            {
                                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            // < --Personenkonten

                            StellenSachkontenSachkonten.Clear();
                            StellenPersonenKonten.Clear();
                            StellenPersonenLieferanten.Clear();

                        }
                        catch (Exception ex)
                        {
                            // Any error during length detection is only shown; the method goes on
                            // and still returns the client data read so far.
                            MessageBox.Show(ex.Message, "Kontenplan ermitteln");
                        }
                    }
                }

                #endregion
            }
            // Runs whatever the detection outcome was; all dtb_mandant2.csv files found
            // recursively are passed to MandantenstammGespeichert.
            List<string> files = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (files.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, files);
            }


            Liste_Mandantenstamm.Add(mandantenstamm);

            return Liste_Mandantenstamm;
        }

        #region Constructor

        public Xba()
        {

        }

        #endregion

        #region DatenEinlesen

        /// <summary>
        /// Code page 1252, used by every PrepareData call in the import methods.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Maps an object ID from aokto.csv column 0 to the account number in column 1;
        /// Matching_ObjectID fills it and Verrechnungskonto_Buchungen reads it to resolve journal
        /// lines.
        /// </summary>
        private Dictionary<string, string> Dict_ObjectID = new Dictionary<string, string>();

        /// <summary>
        /// Runs the import: it locates the files, reads the column layout, builds the object-ID map
        /// and then fills the account and posting lists of thirdPartyProvidersImport according to
        /// the check boxes in faktoren.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Reset on each run so IDs from an earlier import cannot resolve lines of this one.
            Dict_ObjectID = new Dictionary<string, string>();

            #region Sachkonten

            FileInfo fileinformation;
            string path_aokto = string.Empty;
            string path_aobzl = string.Empty;

            // The search is recursive; if a name occurs in several folders, the last file
            // enumerated is used.
            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileinformation = new FileInfo(file);

                if (fileinformation.Name.ToLower().Equals("aokto.csv"))
                {
                    path_aokto = fileinformation.FullName;
                    continue;
                }
                else if (fileinformation.Name.ToLower().Equals("aobzl.csv"))
                {
                    path_aobzl = fileinformation.FullName;
                    continue;
                }
            }

            // Must run before Kontenstamm and Verrechnungskonto_Buchungen, because both read
            // column positions from the dictionaries it builds.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(path_aokto))
            {
                // Runs whenever aokto.csv exists, even if accounts are not selected, because
                // postings are resolved through Dict_ObjectID; without aokto.csv the map stays
                // empty and every posting line is skipped.
                Matching_ObjectID(path_aokto, faktoren,kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
            {
                if (!string.IsNullOrEmpty(path_aokto))
                {
                    // Customer, supplier and general-ledger accounts are all read in one pass, so
                    // any one of the three check boxes imports all three kinds.
                    Kontenstamm(path_aokto,  faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            if (faktoren.Chk_Buchungen)
            {
                if (!string.IsNullOrEmpty(path_aobzl))
                {
                    // Postings need aobzl.csv; without it no journal lines are produced and no
                    // message is shown here.
                    Verrechnungskonto_Buchungen(path_aobzl,faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            #endregion

        }

        /// <summary>
        /// Rebuilds Dict_Buchungen and Dict_Kontenplan from index.xml, mapping each column name of
        /// the aobzl and aokto tables to its position. For example, aokto columns named ObjectID,
        /// Kontonummer, Bezeichnung and Kontotyp map to 0, 1, 2 and 3.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Initialisierung der Dicts
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();

            XmlDocument xml_Fremdanbieter = new XmlDocument();

            string index = "index.xml";
            List<string> files = new List<string>();
            files = Directory.EnumerateFiles(faktoren.Path_Import, index.ToLower(), SearchOption.AllDirectories).ToList();

            if (files.Count > 0)
            {
                // Takes the folder of the first index.xml found and rebuilds the path from it, so
                // the load below always uses that first match.
                DirectoryInfo di = new DirectoryInfo(files.First());
                di = di.Parent;
                string indexxml = Path.Combine(di.FullName, index);

                if (File.Exists(indexxml))
                {
                    try
                    {
                        xml_Fremdanbieter.Load(Path.Combine(di.FullName, index));

                        // Every Table element below Media is visited; a table whose URL contains
                        // both names would be mapped twice.
                        foreach (XmlNode knoten in xml_Fremdanbieter.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without a URL element throws a NullReferenceException, which
                            // reaches the outer catch and clears both maps.
                            if (knoten.SelectSingleNode("URL").InnerText.ToLower().Contains("aobzl"))
                            {
                                // A missing VariableLength element makes entries null, and the
                                // inner catch then moves on to the next table.
                                var entries = knoten.SelectSingleNode("VariableLength");

                                try
                                {
                                    int NummerBuchungen = 0;
                                    foreach (XmlNode item in entries.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            // A child without a Name is skipped before the counter
                                            // advances, so it takes no column position.
                                            continue;
                                        }

                                        // A repeated column name keeps its first position, but the
                                        // counter still advances for it.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, NummerBuchungen);
                                        }

                                        NummerBuchungen++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if (knoten.SelectSingleNode("URL").InnerText.ToLower().Contains("aokto"))
                            {
                                var entries = knoten.SelectSingleNode("VariableLength");

                                try
                                {
                                    int NummerKonten = 0;
                                    foreach (XmlNode item in entries.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, NummerKonten);
                                        }

                                        NummerKonten++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After a failed load both maps are empty, so Kontenstamm skips every row
                        // for lack of "Kontonummer" and every posting line is skipped for lack of
                        // "ObjectIDKonto".
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Kontenplan.Clear();
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine
                                                   + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine
                                                   + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                files.Clear();
            }
            // Also reached when no index.xml was found at all, so that case shows two messages.
            if (thirdPartyProvidersImport.Dict_Buchungen.Count == 0)
            {
                MessageBox.Show("Es konnten keine Buchungsinformationen aus der index.xml ausgelesen werden. Bitte erstellen Sie eine GDPdU Ausgabe "
                    + "nur für die Finanzbuchhaltung.", "Fehler in den Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Fills Dict_ObjectID from aokto.csv by fixed position, column 0 as the ID and column 1 as
        /// the account number, without using Dict_Kontenplan; the header row is skipped.
        /// </summary>
        private void Matching_ObjectID(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines;

            #region Main

            lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int LineCount = 0;

            // Object ID "0" is preset to the new clearing account; since existing keys are never
            // overwritten, a row with ID "0" in the file cannot replace it.
            if (!Dict_ObjectID.ContainsKey("0"))
            {
                Dict_ObjectID.Add("0", faktoren.Neu_Skr_VerrechnungsKonto.ToString());
            }

            foreach (var cell in lines.Skip(1))
            {
                LineCount++;
                try
                {
                    string objID = cell[0].Replace("\"", "");
                    string ss = cell[1].Replace("\"", "");

                    // A repeated object ID keeps its first account number.
                    if (!Dict_ObjectID.ContainsKey(objID))
                    {
                        Dict_ObjectID.Add(objID, ss);
                    }
                }
                catch (Exception ex)
                {
                    // A row with fewer than two columns shows one message for each such row, and
                    // reading goes on.
                    MessageBox.Show(ex.Message, "Ermitteln ObjectID");
                    continue;
                }
            }

            lines.Clear();

            #endregion
        }

        #region Kontenstamm

        /// <summary>
        /// Converts each aokto.csv row into a debtor, a creditor or a general-ledger account,
        /// depending on the "Kontotyp" column. Column positions come from Dict_Kontenplan, and a
        /// row is skipped when "Kontonummer" is unknown. At the end the four target lists are
        /// sorted by number.
        /// </summary>
        private void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines;

            lines = Faktoren.PrepareData(path,new string[] { ";" }, encoding);
            int globalIndex = 0;

            #region Schleife

            foreach (var cell in lines.Skip(1))
            {
                var sachkonto = new Sachkonto();
                var personenkonto = new Personenkonto();
                var unterkonto = new Unterkonto();
                string KontoTyp = string.Empty;

                globalIndex++;

                try
                {
                    #region Buchungen

                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out int ColkontonrKonto))
                    {
                        sachkonto.AltKonto = cell[ColkontonrKonto].Replace("\"", "");
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out int Colbezeichnung))
                    {
                        sachkonto.KURZBEZ = cell[Colbezeichnung].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontotyp", out int Colkontotyp))
                    {
                        KontoTyp = cell[Colkontotyp].Replace("\"", "");
                    }

                    if (KontoTyp.ToLower().Equals("kundenkonto"))
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.AltKonto = sachkonto.AltKonto;
                        // A numeric account number loses its leading zeros, e.g. "000123" becomes
                        // "123", before it is converted.
                        if (double.TryParse(personenkonto.AltKonto, out double Betrag)) personenkonto.AltKonto = Betrag.ToString();

                        // The converted number must be numeric: during a chart change a failing
                        // account is dropped silently, otherwise it is marked as rejected and
                        // listed for the user.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out double Betrag_Kto))
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                            else
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                        }

                        // With multiplier 10, account 10001 becomes 100010; a multiplier of 1 or
                        // less leaves the number as it is.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Debtors and creditors share one allowed range, from the first debtor to
                        // the last creditor number; outside it the user is asked, and OK lists the
                        // account and continues, while any other answer ends the method without
                        // the final sorting.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else if (KontoTyp.ToLower().Equals("lieferantenkonto"))
                    {
                        // Same steps as the customer branch, except that the result goes to the
                        // creditor list.
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.AltKonto = sachkonto.AltKonto;
                        if (double.TryParse(personenkonto.AltKonto, out double Betrag)) personenkonto.AltKonto = Betrag.ToString();

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out double Betrag_Kto))
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                            else
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                        }


                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                    else
                    {
                        // Every type other than the two person-account types is treated as a
                        // general-ledger account.
                        if (double.TryParse(sachkonto.AltKonto, out double Betrag))
                        {
                            sachkonto.AltKonto = Betrag.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(sachkonto.KONTO, out double Betrag_Kto))
                        {
                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                            else
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                        }

                        // A converted number with a dot part is split into main and sub account,
                        // e.g. "1200.1" gives main account "1200" and sub account "1"; the main
                        // account then loses its description, which goes to the sub account.
                        string[] einzelnesachkonto = sachkonto.KONTO.Split('.');

                        if (einzelnesachkonto.Length > 1)
                        {
                            sachkonto.KONTO = einzelnesachkonto[0];

                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, einzelnesachkonto[1], sachkonto.BEZEICHNUNG, einzelnesachkonto[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                        // The sub account is added only when its SATZARTUKTO reads "UK" after the
                        // steps above.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }

                    #endregion
                }
                catch (Exception ex)
                {
                    // globalIndex counts data rows from 1, so ErrorResult can name the failing
                    // row; an answer other than "OK" ends the method and skips the sorting below.
                    if (sachkonto.ErrorResult(ex, globalIndex).ToString() == "OK") continue;
                    return;
                }
            }

            lines.Clear();

            #endregion

            // Numeric sorting puts "900" before "1200", which string ordering would not; it needs
            // each KONTO in these lists to parse as Int64.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy((k) => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy((k) => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy((k) => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy((k) => Convert.ToInt64(k.KONTO)).ToList();

        }

        #endregion

        #region Verrechnungskonto_Buchungen

        /// <summary>
        /// Converts each aobzl.csv line into a Buchung. The account comes from the object ID
        /// through Dict_ObjectID, the amount is debit minus credit, and the contra account is
        /// either the clearing account or an opening-balance account chosen from the account range.
        /// </summary>
        private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> lines;

            lines = Faktoren.PrepareData(path,new string[] { ";" }, encoding);
            int globalIndex = 0;

            #region Schleife

            foreach (var cell in lines.Skip(1))
            {
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                string zugehoerigeBilanzseite = string.Empty;
                globalIndex++;

                try
                {

                    #region Buchungen

                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Journal lines do not carry account numbers. They carry object IDs that
                    // Matching_ObjectID has mapped to account numbers, so Matching_ObjectID must
                    // run before this method. If the "ObjectIDKonto" column is missing from the
                    // index, every line is skipped. If the column is present but the ID is
                    // unknown, the line is skipped as well.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDKonto", out int ColSachkontoKonto))
                    {
                        if (Dict_ObjectID.TryGetValue(cell[ColSachkontoKonto].Replace("\"", ""), out string ObjectSachkontoKonto))
                        {
                            buchung.AltKonto = ObjectSachkontoKonto;

                            // Leading zeros are dropped before the skip test and the conversion,
                            // e.g. "01200" becomes "1200".
                            if (double.TryParse(buchung.AltKonto, out double Betrag))
                            {
                                buchung.AltKonto = Betrag.ToString();
                            }

                            bool skipKonto = false;

                            // Numeric accounts are tested in their integer form and other text as
                            // it stands; a skipped account drops the whole line.
                            if (double.TryParse(buchung.AltKonto, out double debugBetrag))
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skipKonto)
                            {
                                continue;
                            }

                            // Ermitteln_Konto derives the new account number and may mark the line
                            // as rejected; rejected lines go to the hint list and are not booked.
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
                    }
                    else
                    {
                        continue;
                    }
                    // The credit-side object ID only fills the two free fields, the original
                    // account and its converted number; the booked contra account is set further
                    // down, and an unknown ID leaves both fields unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDKontoHaben", out int ColSachkontoKontoHaben))
                    {
                        if (Dict_ObjectID.TryGetValue(cell[ColSachkontoKontoHaben].Replace("\"", ""), out string ObjectSachkontoKontoHaben))
                        {
                            buchung.AltGegenkonto = ObjectSachkontoKontoHaben;
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out int ColBelegdatum))
                    {
                        // The year-month-day value "2023-03-15" becomes "15.03.2023", giving
                        // WjMonat 3, KaldenderJahrMonat "3" and KaldenderJahrJahr "2023"; the text
                        // is parsed back with the current culture, and a value without two dashes
                        // throws into the catch.
                        string[] Datum = cell[ColBelegdatum].Replace("\"", string.Empty).Split('-');
                        string Jahr = Datum[0];
                        string Monat = Datum[1];
                        string Tag = Datum[2];

                        buchung.BUCHUNGSDATUMTAG = Tag + "." + Monat + "." + Jahr;
                        buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);
                        buchung.WjMonat = Convert.ToInt32(Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        // The document date is the booking date itself and is then checked against
                        // it by BelegdatumsPruefung_mit_BuchungsdatumTag.
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    // Both document numbers are object IDs taken as they stand; they are not
                    // looked up in Dict_ObjectID.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDBelegeSH", out int ColBelegnummer))
                    {
                        buchung.BELEGNR = cell[ColBelegnummer].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDRootSH", out int ColBelegnummer2))
                    {
                        buchung.BELEGNR2 = cell[ColBelegnummer2].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out int ColBuchungstext))
                    {
                        // Quotes and any semicolons are removed from the posting text.
                        buchung.BUCHUNGSTEXT = cell[ColBuchungstext].Replace("\"", "").Replace(";", "");
                    }


                    // Amounts are parsed with the current culture; a missing column leaves that
                    // side at its default.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BetragSoll", out int ColBetragSoll))
                    {
                        buchung.BetragSoll = Convert.ToDouble(cell[ColBetragSoll].Replace("\"", string.Empty));
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BetragHaben", out int ColBetragHaben))
                    {
                        buchung.BetragHaben = Convert.ToDouble(cell[ColBetragHaben].Replace("\"", string.Empty));
                    }

                    // Debit minus credit, rounded to cents: debit 100.00 and credit 0 give 100,
                    // debit 0 and credit 45.50 give -45.5.
                    buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                    // Lines that net to zero produce no posting.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SV", out int ColSV))
                    {
                        zugehoerigeBilanzseite = cell[ColSV].Replace("\"", "");
                    }

                    // "wahr" in the SV column, in any case, marks an opening-balance line with
                    // posting key 7; its contra account depends on the range of the new account,
                    // and the creditor test must come first. With debtors from 10000 and creditors
                    // from 70000, account 70001 gets Neu_Skr_Sv_Kred, 10001 gets Neu_Skr_Sv_Deb
                    // and 1200 gets Neu_Skr_Sv_Sach.
                    if (zugehoerigeBilanzseite.ToLower().Equals("wahr"))
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                    }
                    else
                    {
                        // All other lines are booked against the clearing account with posting key
                        // 4, which is the same account that object ID "0" resolves to.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    #endregion
                }
                catch (Exception ex)
                {
                    // An answer other than "OK" ends the import of the remaining lines; lines
                    // already added stay in ListeBuchung.
                    if (buchung.ErrorResult(ex, globalIndex).ToString() == "OK") continue;
                    return;
                }
            }

            lines.Clear();

            #endregion
        }

        #endregion 

        #endregion 

    }
}
