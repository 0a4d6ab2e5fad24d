/*
 * Detects and converts a bookkeeping export made of aofir.csv, aokto.csv, aobzl.csv and an
 * index.xml column description. CanConvert and SetControls decide whether this provider applies.
 * MandantenstammAusWirtschaftsjahr then reads the company row, the fiscal year and the account
 * number lengths into a Mandantenstamm. DatenEinlesen runs the import in a fixed order: column
 * positions from index.xml go into the two dictionaries of ThirdPartyProvidersImport, aokto.csv
 * fills the object-id lookup Dict_ObjectID and the account master lists, and aobzl.csv becomes
 * postings whose accounts are resolved through that lookup. Every posting gets the clearing
 * account, or an opening-balance account, as its counter account.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Keeps no state between calls except Dict_ObjectID and encoding; every other member is a
    /// constant answer or works only on the arguments passed in.
    /// </summary>
    class Xba:IThirdPartyProvider
    {
        #region Properties
        /// <summary>
        /// Fixed to the clearing-account mode, which is the mode Verrechnungskonto_Buchungen
        /// carries out by giving every ordinary posting Neu_Skr_VerrechnungsKonto as counter
        /// account.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get;  set; }
        public bool Buchungskreisverwaltung { get;  set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Constant selection flags: general ledger, customers, suppliers, postings and the ledger
        /// as a whole are enabled and preselected, the client flag is preselected but not enabled,
        /// and fixed assets, open items and balance lists are off.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// FreieFelder is true, and Verrechnungskonto_Buchungen does fill BU_FREIESFELD1 and
        /// BU_FREIESFELD2 with the original and the converted credit-side account.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return true; } }

       
        /// <summary>
        /// Prefix handling is switched off: no prefix option is enabled or checked, and both prefix
        /// values are 0.
        /// </summary>
        public bool Praefix_Freischalten {  get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get{ return 0; } }
       
        /// <summary>
        /// Maps aokto.csv object ids to account numbers; Matching_ObjectID fills it,
        /// Verrechnungskonto_Buchungen reads it, and DatenEinlesen replaces it at the start of
        /// every run.
        /// </summary>
        private Dictionary<string, string> Dict_ObjectID = new Dictionary<string, string>();

        /// <summary>
        /// Uses the default ToString, which gives the full type name; callers take the part after
        /// the last dot, which is "Xba".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion


        /// <summary>
        /// Decides applicability purely from the file names in FremdanbieterInfos; no file content
        /// is opened.
        /// </summary>
        public bool CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            string name_File_aofir = "aofir.csv";
            string name_File_aokto = "aokto.csv";
            string name_File_aobzl = "aobzl.csv";
         
            string name_index = "index.xml";

            bool file_aofir = false;
            bool file_aokto = false;
            bool file_aobzl = false;
         
            bool file_index = false;
           

            // Only the lower-cased file name part is compared, so "Export\AOFIR.CSV" counts as
            // aofir.csv; the folders are not checked, so the files may lie in different folders.
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo f = new FileInfo(item);
                if (f.Name.ToLower().Equals(name_File_aofir)) file_aofir = true;
                if (f.Name.ToLower().Equals(name_File_aokto)) file_aokto = true;
                if (f.Name.ToLower().Equals(name_File_aobzl)) file_aobzl = true;
              
                if (f.Name.ToLower().Equals(name_index)) file_index = true;
            }

            // All four files are required, and any further files in the list make no difference.
            return file_aofir && file_aokto && file_aobzl && file_index;
        }

        public List<string> EmbeddedProvider()
        {
            // The only provider name this class answers to; SetControls compares against this
            // list.
            return new List<string>() { "Xba" };
        }
      

        /// <summary>
        /// Returns true only when ProviderName equals "Xba" exactly, case included.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool localBool = false;
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    localBool = true;
                    break;
                }
            }
            return localBool;

        }

        /// <summary>
        /// Builds one Mandantenstamm from the export below PathZeitraum and returns it in a
        /// one-element list. Failures are reported through mandant.Result and an empty
        /// Mandantennummer rather than through an exception.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {


            Analyse analyse = new Analyse();

            List<Mandantenstamm> Liste_Mandantenstamm = new List<Mandantenstamm>();

            FileInfo info;
            List<string> row_aofir = new List<string>();


            Mandantenstamm mandant = new Mandantenstamm();
            
            // Only the value "manuell" runs the manual provider check, which decides
            // mandant.Result; any other value counts as a passed check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }

            // A failed check returns early only when ErrorResult answers OK. For any other answer
            // the reading block is skipped, the saved-client lookup at the end still runs, and the
            // mandant is returned with Result false.
            if (!mandant.Result)
            {

                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    Liste_Mandantenstamm.Add(mandant);
                    return Liste_Mandantenstamm;
                }
            }
            else
            {
                #region einlesen
                List<string> list_PathNames = new List<string>();
                    
                    // The search is recursive, and the pattern matches only files named aofir.csv
                    // (file matching on Windows ignores case).
                    list_PathNames = Directory.EnumerateFiles(PathZeitraum, "aofir.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    // More than one aofir.csv anywhere below the path is rejected:
                    // Error_AnzahlJahre_Result receives the count and the short class name, and
                    // the mandant is returned with Result false and an empty number.
                    if (list_PathNames.Count > 1)
                    {
                        var error = mandant.Error_AnzahlJahre_Result(list_PathNames.Count, NameDerKlasse.Split('.').Last()).ToString();
                        list_PathNames.Clear();
                        mandant.Mandantennummer = string.Empty;
                        mandant.Result = false;
                        Liste_Mandantenstamm.Add(mandant);
                        return Liste_Mandantenstamm;
                    }

                    // Runs at most once, since the check above leaves zero or one file. With no
                    // file the mandant keeps Result true but gets no company data and no
                    // PathOriginalFibu.
                    foreach (String pathNameFile in Directory.EnumerateFiles(PathZeitraum, "aofir.csv".ToLower(), SearchOption.AllDirectories))
                    {
                        info = new FileInfo(pathNameFile);

                        try
                        {
                            // The first listed path is the same file as pathNameFile, because only
                            // one is left. Encoding.Default is the system ANSI code page, unlike
                            // the fixed code page 1252 that the import methods use.
                            row_aofir = File.ReadAllLines(list_PathNames.FirstOrDefault(), Encoding.Default).ToList();

                            // Row 0 is the header. Every further row overwrites the same mandant
                            // fields, so with several company rows the last one wins.
                            for (int i = 1; i < row_aofir.Count; i++)
                            {
                                string[] rows_aofir = row_aofir[i].Split(';');

                                // The fiscal year start arrives as year-month-day and is split on
                                // hyphens, so YYYY-MM-DD becomes WjBeginn DD.MM.YYYY, and the year
                                // alone becomes mandant.Jahr. An empty field leaves earlier values
                                // untouched; a value with fewer than two hyphens throws into the
                                // catch below.
                                if (!String.IsNullOrEmpty(rows_aofir[1].Replace("\"", string.Empty)))//wjbeginn
                                {
                                    var _splitt = rows_aofir[1].Replace("\"", string.Empty).Split('-');
                                    mandant.WjBeginnJahr = _splitt[0];
                                    mandant.WjBeginnMonat = _splitt[1];
                                    mandant.WjBeginnTag = _splitt[2];
                                    mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                                    mandant.Jahr = mandant.WjBeginnJahr;
                                }

                                // Same conversion for the fiscal year end; Jahr is taken only from
                                // the start date.
                                if (!String.IsNullOrEmpty(rows_aofir[2].Replace("\"", string.Empty)))//wjende
                                {
                                    var _splitt = rows_aofir[2].Replace("\"", string.Empty).Split('-');
                                    mandant.WjEndeJahr = _splitt[0];
                                    mandant.WjEndeMonat = _splitt[1];
                                    mandant.WjEndeTag = _splitt[2];
                                    mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                }

                                // Columns 3 to 12 are read by fixed position, not through
                                // index.xml. A row with fewer than 13 columns throws and is
                                // reported in the message box below. Kurzbezeichnung is a copy of
                                // the name.
                                mandant.Name1 = rows_aofir[3].Replace("\"", string.Empty); // bezeichnung
                                mandant.Kurzbezeichnung = mandant.Name1;
                                mandant.Strasse = rows_aofir[4].Replace("\"", string.Empty); // strasse
                                mandant.Plz = rows_aofir[5].Replace("\"", string.Empty); // plz
                                mandant.Ort = rows_aofir[6].Replace("\"", string.Empty); // ort
                                mandant.Telefon1 = rows_aofir[7].Replace("\"", string.Empty); // telefon
                                mandant.Telefon1 = rows_aofir[7].Replace("\"", string.Empty); // telefon
                                mandant.Fax = rows_aofir[8].Replace("\"", string.Empty);
                                mandant.Email = rows_aofir[9].Replace("\"", string.Empty); // e-mail
                                mandant.Url = rows_aofir[10].Replace("\"", string.Empty); // url
                                // Slashes are removed from the tax number, for example "12/345"
                                // becomes "12345".
                                mandant.SteuerNummer = rows_aofir[11].Replace("\"", string.Empty).Replace("/",string.Empty); // steuernummer
                                mandant.UstID = rows_aofir[12].Replace("\"", string.Empty);

                                // The folder of aofir.csv becomes PathOriginalFibu, and aokto.csv
                                // is looked up in that folder next.
                                mandant.PathOriginalFibu = info.DirectoryName;
                                mandant.Provider = NameDerKlasse.Split('.').Last();
                                mandant.Result = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A read or parse error is only shown; the mandant keeps whatever
                            // fields were set before the error.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        

                    }
                    #endregion einlesen
                    // Account lengths are determined only when aokto.csv lies in the same folder
                    // as aofir.csv.
                    if (File.Exists(Path.Combine(mandant.PathOriginalFibu, "aokto.csv")))
                    {

                        #region Länge und Kontenart ermitteln
                        List<Int32> listPersonenKonten = new List<Int32>();
                        List<Int32> listDebitoren = new List<Int32>();
                        List<Int32> listKreditoren = new List<Int32>();
                        List<string> list_aokto = new List<string>();
                        list_aokto = File.ReadAllLines(Path.Combine(mandant.PathOriginalFibu, "aokto.csv"), Encoding.Default).ToList();
                        if (list_aokto.Count > 0)
                        {
                            try
                            {
                                // Column 2 holds the designation that is matched against text
                                // prefixes, column 1 holds the account number and column 3 the
                                // account type. These positions are fixed here and do not depend
                                // on index.xml.
                                int isBank = 2;
                                int isKontoNummerNr = 1;
                                    
                                // skr03_Kasse, skr03_SvF and skr03_SvV are not filled anywhere in
                                // this method and reach SkrParameter as empty strings.
                                string skr03_Kasse = string.Empty;
                                string skr03_Forderungen_aus_Lief = string.Empty;
                                string skr03_Debitoren = string.Empty;
                                string skr03_Verbindlichkeiten_a_Lief_Leist = string.Empty;
                                string skr03_Kreditoren = string.Empty;
                                string skr03_SvF = string.Empty;
                                string skr03_SvV = string.Empty;

                                // Each search stops at the first matching row. The prefix test
                                // lower-cases the designation, but the type comparison with
                                // kundenkonto and lieferantenkonto is case-sensitive. The
                                // non-short-circuit & evaluates all three parts, so a row with
                                // fewer than four columns throws, and the catch below then ends
                                // the whole length detection.
                                for (int i = 0; i < list_aokto.Count ; i++)
                                {

                                    if (list_aokto[i].Split(';').ElementAt(isBank).Replace("\"", string.Empty).ToLower().StartsWith("bank")
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                    {
                                        // The number of the first non-personal row whose
                                        // designation starts with "bank" goes into
                                        // skr03_Debitoren. Parsing it to Int64 drops leading
                                        // zeros, so "01200" becomes "1200"; a non-numeric number
                                        // throws.
                                        skr03_Debitoren = list_aokto[i].Split(';').ElementAt(isKontoNummerNr).Replace("\"", string.Empty);
                                        skr03_Debitoren = Convert.ToString(Convert.ToInt64(skr03_Debitoren));
                                        break;
                                    }
                                }

                                // The same search is repeated with other prefixes: "kasse" fills
                                // skr03_Kreditoren, "edv-software" fills
                                // skr03_Verbindlichkeiten_a_Lief_Leist, and "forderungen a. l. l."
                                // fills skr03_Forderungen_aus_Lief. A prefix that matches no row
                                // leaves its string empty.
                                for (int i = 0; i < list_aokto.Count; i++)
                                {
                                    if (list_aokto[i].Split(';').ElementAt(isBank).Replace("\"", string.Empty).ToLower().StartsWith("kasse")
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto" 
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                    {
                                        skr03_Kreditoren = list_aokto[i].Split(';').ElementAt(isKontoNummerNr).Replace("\"", string.Empty);
                                        skr03_Kreditoren = Convert.ToString(Convert.ToInt64(skr03_Kreditoren));
                                        break;
                                    }
                                }

                                for (int i = 0; i < list_aokto.Count; i++)
                                {
                                    if (list_aokto[i].Split(';').ElementAt(isBank).Replace("\"", string.Empty).ToLower().StartsWith("edv-software")
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                    {
                                        skr03_Verbindlichkeiten_a_Lief_Leist = list_aokto[i].Split(';').ElementAt(isKontoNummerNr).Replace("\"", string.Empty);
                                        skr03_Verbindlichkeiten_a_Lief_Leist = Convert.ToString(Convert.ToInt64(skr03_Verbindlichkeiten_a_Lief_Leist));
                                        break;
                                    }
                                }

                                for (int i = 0; i < list_aokto.Count; i++)
                                {
                                    if (list_aokto[i].Split(';').ElementAt(isBank).Replace("\"", string.Empty).ToLower().StartsWith("forderungen a. l. l.")
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "kundenkonto"
                                        & list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty) != "lieferantenkonto")
                                    {
                                        skr03_Forderungen_aus_Lief = list_aokto[i].Split(';').ElementAt(isKontoNummerNr).Replace("\"", string.Empty);
                                        skr03_Forderungen_aus_Lief = Convert.ToString(Convert.ToInt64(skr03_Forderungen_aus_Lief));
                                        break;
                                    }
                                }

                                 // The numbers found go to SkrParameter together with the mandant;
                                 // afterwards a filled LaengeSachkonten is marked as "ermittelt".
                                 mandant.SkrParameter(mandant,
                                   skr03_Debitoren,
                                   skr03_Forderungen_aus_Lief,
                                   skr03_Kasse,
                                   skr03_Kreditoren,
                                   skr03_Verbindlichkeiten_a_Lief_Leist,
                                skr03_SvF,
                                skr03_SvV);
                                if (!string.IsNullOrEmpty(mandant.LaengeSachkonten)) mandant.Art_Laenge_Sachkonten = "ermittelt";

                                // Unlike the searches above, this loop covers every row and
                                // compares the lower-cased type. Each customer or supplier number
                                // is normalised through double parsing before its length is taken,
                                // so "010001" becomes "10001" with length 5. The length goes into
                                // the customer or supplier list and always into the combined list.
                                for (int i = 0; i < list_aokto.Count; i++)
                                {
                                    if (list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "kundenkonto"
                                       | list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "lieferantenkonto")
                                    {
                                        string ValueLaenge = list_aokto[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                        double conValueNum;
                                        if (double.TryParse(ValueLaenge, out conValueNum))
                                        {
                                            ValueLaenge = conValueNum.ToString();
                                        }

                                        if (list_aokto[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower().Equals("kundenkonto"))
                                        {
                                            listDebitoren.Add(ValueLaenge.Length);
                                        }
                                        else
                                        {
                                            listKreditoren.Add(ValueLaenge.Length);
                                        }
                                        listPersonenKonten.Add(ValueLaenge.Length);
                                    }
                                }

                                // Personen_Laengen evaluates the three length lists. If the
                                // mandant's Result is false afterwards, the mandant is returned at
                                // once with an empty number, and the saved-client lookup below is
                                // skipped.
                                mandant.Personen_Laengen(mandant, listDebitoren, listKreditoren, listPersonenKonten);
                                if (!mandant.Result)
                                {
                                    mandant.Mandantennummer = string.Empty;
                                    Liste_Mandantenstamm.Add(mandant);
                                    return Liste_Mandantenstamm;
                                }

                                if (!String.IsNullOrEmpty(mandant.LaengePersonenkonten)) mandant.Art_Laenge_Personenkonten = "ermittelt";

                                listPersonenKonten.Clear();
                                listDebitoren.Clear();
                                listKreditoren.Clear();
                            }
                            catch (Exception ex)
                            {
                                // Errors during length detection are only shown; the mandant is
                                // still returned with whatever was set so far.
                                MessageBox.Show(ex.Message, "Kontenplan ermitteln");
                            }
                        }
                        #endregion Länge und Kontenart ermitteln
                    }
                }

            // Runs for every path that reaches this point: if dtb_mandant2.csv exists anywhere
            // below PathZeitraum, MandantenstammGespeichert receives the mandant and all found
            // paths.
            List<string> list_dtb_mandant = new List<string>();
            list_dtb_mandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (list_dtb_mandant.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, list_dtb_mandant);
            }
            
            Liste_Mandantenstamm.Add(mandant);
            return Liste_Mandantenstamm;
        }


        #region Einlesevorgang
        /// <summary>
        /// Runs the import in an order the later steps rely on: column positions first, then the
        /// object-id lookup, then account master data, then postings. faktoren.Path_Import is
        /// searched recursively, and if a file name occurs more than once, the last path enumerated
        /// is used.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The lookup is rebuilt on every run so that ids from an earlier import cannot carry
            // over into this one.
            Dict_ObjectID = new Dictionary<string, string>();

            FileInfo info;

            string path_aokto = string.Empty;
            string path_aobzl = string.Empty;

            foreach (String item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                info = new FileInfo(item);

                if (info.Name.ToLower().Equals("aokto.csv"))
                {
                    path_aokto = info.FullName;
                }
                else if (info.Name.ToLower().Equals("aobzl.csv"))
                {
                    path_aobzl = info.FullName;
                }
            }

            // Must come first, because Kontenstamm and Verrechnungskonto_Buchungen read every
            // column through the dictionaries filled here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(path_aokto))
            {
                // The object-id lookup is built whenever aokto.csv exists, regardless of the
                // checkboxes, because the postings need it to turn object ids into account
                // numbers.
                Matching_ObjectID(path_aokto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
            // Account master data is read if any of the three account kinds is selected;
            // Kontenstamm itself does not check the individual flags, so all kinds are imported.
            if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
            {
                if (!string.IsNullOrEmpty(path_aokto))
                {
                    Kontenstamm(path_aokto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Postings are skipped without a message when aobzl.csv is missing.
            if (faktoren.Chk_Buchungen && !string.IsNullOrEmpty(path_aobzl))
            {
                Verrechnungskonto_Buchungen(path_aobzl, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Fills Dict_Buchungen and Dict_Kontenplan with column name to column position, taken from
        /// the index.xml tables whose URL mentions aobzl or aokto. Both dictionaries are replaced
        /// first, so a missing or broken index leaves them empty.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {

            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();

            string index = "index.xml";
            List<String> index_files = new List<string>();
            // Only the first index.xml found is used; its folder is the Parent of the file path,
            // and the file name is joined back onto it.
            index_files = Directory.EnumerateFiles(faktoren.Path_Import, index.ToLower(), SearchOption.AllDirectories).ToList();
            if (index_files.Count > 0)
            {
                DirectoryInfo dirinfo = new DirectoryInfo(index_files.First());
                dirinfo = dirinfo.Parent;
                if (File.Exists(Path.Combine(dirinfo.FullName, index)))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    try
                    {
                        xmlDoc.Load(Path.Combine(dirinfo.FullName, index));
                        // The XPath visits every Table under Media at any depth. A Table without a
                        // URL child throws, and the outer catch then stops reading any further
                        // tables.
                        foreach (XmlNode node_table in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
                        {

                            // The position counter advances only for children that have a Name.
                            // For example, children Konto, one without a Name, then Betrag give
                            // Konto 0 and Betrag 1. A repeated name keeps its first position but
                            // still advances the counter.
                            if ((node_table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("aobzl"))
                            {
                                // A table without VariableLength throws inside the loop, and the
                                // catch moves on to the next table.
                                XmlNode node0 = node_table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index_counter = 0;
                                    foreach (XmlNode node in node0.ChildNodes)
                                    {
                                        Datenfeld datafield = new Datenfeld();
                                        try
                                        {
                                            datafield.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datafield.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datafield.Feld, index_counter);
                                        }
                                        index_counter++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Same counting for the chart of accounts; errors here are swallowed,
                            // and the next table is read.
                            if ((node_table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("aokto"))
                            {
                                XmlNode node0 = node_table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index_counter = 0;
                                    foreach (XmlNode node in node0.ChildNodes)
                                    {
                                        Datenfeld datafield = new Datenfeld();
                                        try
                                        {
                                            datafield.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datafield.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datafield.Feld, index_counter);
                                        }
                                        index_counter++;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After a broken index both dictionaries are emptied, so no accounts or
                        // postings are read.
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Kontenplan.Clear();
                        MessageBox.Show(ex.Message + Environment.NewLine 
                            + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine 
                            + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                     MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
               index_files.Clear();
            }
           

            // With no posting columns known, Verrechnungskonto_Buchungen later skips every row
            // because ObjectIDKonto cannot be found, so this message is the only notice.
            if (thirdPartyProvidersImport.Dict_Buchungen.Count == 0)
            {
                MessageBox.Show("Es konnten keine Buchungsinformationen aus der index.xml ausgelesen werden. Bitte erstellen Sie eine GDPdU Ausgabe nur für die Finanzbuchhaltung.", "Fehler in den Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Code page 1252 is used to read aokto.csv and aobzl.csv during the import, while the
        /// client detection above reads with Encoding.Default.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Maps column 0 of each aokto.csv row, the object id, to column 1, the account number;
        /// these are the same fixed positions used in MandantenstammAusWirtschaftsjahr. Postings
        /// refer to accounts only through these ids.
        /// </summary>
        private void Matching_ObjectID(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int anzahl = 0;

            // Add skr03 (VK) Verrechnungskonto into Dictionary
            if (!Dict_ObjectID.ContainsKey("0")) Dict_ObjectID.Add("0", faktoren.Neu_Skr_VerrechnungsKonto.ToString());

            // Skip(1) drops the header. A row that is too short throws, the error is shown, and
            // the loop goes on with the next row.
            foreach (string[] item in zeilen.Skip(1))
            {
                anzahl++;

                try
                {
                    string objectid_1 = item[0].Replace("\"", "");
                    string objectid_zuordnung = item[1].Replace("\"", "");
                    if (!Dict_ObjectID.ContainsKey(objectid_1))
                        Dict_ObjectID.Add(objectid_1, objectid_zuordnung);
                }
                catch (Exception ex) { MessageBox.Show(ex.Message, "Ermitteln ObjectID"); }
            }

            zeilen.Clear();
        }

        /// <summary>
        /// Sorts each aokto.csv row into customer, supplier or general ledger master data by its
        /// Kontotyp column and converts the old number into the new chart through kontenrahmen_Alt.
        /// All four lists are sorted numerically at the end.
        /// </summary>
        private void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int anzahl = 0;
            foreach (string[] item in zeilen.Skip(1))
            {
                Sachkonto stamm = new Sachkonto();
                Personenkonto stamm_personen = new Personenkonto();
                Unterkonto stamm_unterkonten = new Unterkonto();

                string skr_kontoart = string.Empty;
                anzahl++;
                int index;
                try
                {
                    stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // If index.xml gives no Kontonummer column, every row is skipped and no
                    // accounts are produced.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out index))
                    {
                        stamm.AltKonto = item[index].Replace("\"", "");
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Bezeichnung", out index))
                    {
                        stamm.KURZBEZ = item[index].Replace("\"", "");
                        stamm.BEZEICHNUNG = stamm.KURZBEZ;
                    }

                    // A missing Kontotyp column leaves the type empty, so every account then
                    // counts as a general ledger account.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontotyp", out index))
                    {
                        skr_kontoart = item[index].Replace("\"", "");
                    }

                    // The type comparison ignores case: kundenkonto leads to a customer account,
                    // lieferantenkonto to a supplier account, and anything else to a general
                    // ledger account.
                    if (skr_kontoart.ToLower().Equals("kundenkonto"))
                    {
                        stamm_personen.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stamm_personen.MANDANT = faktoren.Mandant_Nummer_Neu;

                        stamm_personen.AltKonto = stamm.AltKonto;

                        Double ConvertedValue;
                        // Parsing as double drops leading zeros, so "0010001" becomes "10001",
                        // before the number is converted.
                        if (Double.TryParse(stamm_personen.AltKonto, out ConvertedValue))
                        {
                            stamm_personen.AltKonto = ConvertedValue.ToString();
                        }

                        stamm_personen.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_personen.AltKonto, faktoren.KrWechselAktiv);



                        // A non-numeric converted number is recorded as rejected when no chart
                        // change is active; with KrWechselAktiv the account is dropped without a
                        // note.
                        if (!Double.TryParse(stamm_personen.KONTO, out double output))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stamm_personen.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_personen);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv) continue;
                            }
                        }
                        else
                        {
                            // With a multiplier above 1 the number is scaled, so 10001 with
                            // multiplier 10 becomes 100010; a multiplier of 1 or less leaves it
                            // unchanged.
                            if(faktoren.Multiplikator_Personenkonten > 1)
                            {
                                stamm_personen.KONTO = Convert.ToString(Convert.ToInt64(stamm_personen.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // Customers and suppliers share one allowed range, from the start of
                            // the customer range to the end of the supplier range. Outside it, OK
                            // in the dialog records the account and moves on, and any other answer
                            // ends the method at once, before the sorting at the end.
                            if (Convert.ToInt64(stamm_personen.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stamm_personen.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (stamm_personen.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_personen);
                                    continue;
                                }
                                return;
                            }
                        }

                        stamm_personen.BEZEICHNUNG = stamm.BEZEICHNUNG;
                        stamm_personen.KURZBEZ = stamm.KURZBEZ;
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stamm_personen);
                    }
                    else if (skr_kontoart.ToLower().Equals("lieferantenkonto"))
                    {
                        stamm_personen.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        stamm_personen.MANDANT = faktoren.Mandant_Nummer_Neu;

                        stamm_personen.AltKonto = stamm.AltKonto;

                        Double ConvertedValue;
                        if (Double.TryParse(stamm_personen.AltKonto, out ConvertedValue))
                        {
                            stamm_personen.AltKonto = ConvertedValue.ToString();
                        }

                        stamm_personen.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stamm_personen.AltKonto, faktoren.KrWechselAktiv);

                        if (!Double.TryParse(stamm_personen.KONTO, out double output))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stamm_personen.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_personen);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv) continue;
                            }
                        }
                        else
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                stamm_personen.KONTO = Convert.ToString(Convert.ToInt64(stamm_personen.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if (Convert.ToInt64(stamm_personen.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stamm_personen.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (stamm_personen.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stamm_personen);
                                    continue;
                                }
                                return;
                            }
                        }

                        stamm_personen.BEZEICHNUNG = stamm.BEZEICHNUNG;
                        stamm_personen.KURZBEZ = stamm.KURZBEZ;
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stamm_personen);
                    }
                    else
                    {
                        // General ledger accounts get no multiplier and no range check; their
                        // number is normalised and then converted with the ledger converter.
                        Double ConvertedValue;
                        if (Double.TryParse(stamm.AltKonto, out ConvertedValue))
                        {
                            stamm.AltKonto = ConvertedValue.ToString();
                        }

                        stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stamm.AltKonto, faktoren.KrWechselAktiv);

                        if (!Double.TryParse(stamm.KONTO, out double output))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stamm.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stamm);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv) continue;
                            }
                        }

                        // A converted number with a dot carries a sub-account. For "1200.5" the
                        // ledger account becomes 1200, 5 is passed with the designation to
                        // UnterkontoSachkontoErmitteln, and the ledger account's own names are
                        // then cleared.
                        var konto_unterkonto = stamm.KONTO.Split('.');

                        if (konto_unterkonto.Length > 1)
                        {
                            stamm.KONTO = konto_unterkonto[0];
                            stamm_unterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, konto_unterkonto[1], stamm.BEZEICHNUNG, konto_unterkonto[0]);
                            stamm.KURZBEZ = "";
                            stamm.BEZEICHNUNG = "";
                            
                        }
                        // Sachkonto_Nummern_Erweitern runs after the split, so it sees only the
                        // main account number.
                        stamm.Sachkonto_Nummern_Erweitern(stamm, faktoren);
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stamm);

                        // The sub-account is kept only if it carries record type UK; for an
                        // account without a dot it stays a fresh Unterkonto.
                        if (stamm_unterkonten.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stamm_unterkonten);
                        }
                    }
                   
                }
                catch (Exception ex)
                {
                    // anzahl is the 1-based data row number handed to the error dialog. OK
                    // continues with the next row, and any other answer stops the method without
                    // the sorting below.
                    if (stamm.ErrorResult(ex, anzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            zeilen.Clear();
            // Sorting converts each KONTO to Int64, so it relies on every kept number being an
            // integer string.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each aobzl.csv row into a one-sided posting. The row's account comes from
        /// ObjectIDKonto via Dict_ObjectID, and the counter account is either an opening-balance
        /// account or the clearing account; the source's credit-side account is kept only in the
        /// free fields.
        /// </summary>
        private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var zeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int anzahl = 0;
            foreach (string[] item in zeilen.Skip(1))
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string skr_sv = string.Empty;
                anzahl++;
                int index;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without an ObjectIDKonto column every row is skipped, and so is a row
                    // whose id is not in Dict_ObjectID.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDKonto", out index))
                    {
                        if (Dict_ObjectID.TryGetValue(item[index].Replace("\"", ""), out string value))
                        {
                            buchung.AltKonto = value;

                            Double ConvertedValue;
                            // The number is normalised, for example "01200" to "1200". Numeric
                            // numbers are passed to SkipKonto_Check as Int64 text, and an account
                            // on the skip list drops the whole posting.
                            if (Double.TryParse(buchung.AltKonto, out ConvertedValue))
                            {
                                buchung.AltKonto = ConvertedValue.ToString();
                            }
                            bool SkipKonto = false;
                            if (Double.TryParse(buchung.AltKonto, out double result))
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }
                      
                            if (SkipKonto)
                                continue;

                            // Ermitteln_Konto determines the new account. A set Abgelehnt flag
                            // afterwards sends the posting to the notice list instead of the
                            // import.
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

                    // The credit-side account does not become GEGENKONTO; it is stored unconverted
                    // in BU_FREIESFELD1 and converted in BU_FREIESFELD2.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDKontoHaben", out index))
                    {
                        if (Dict_ObjectID.TryGetValue(item[index].Replace("\"", ""), out string value))
                        {
                            buchung.AltGegenkonto = value;
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out index))
                    {
                        // The date arrives as year-month-day and is rebuilt as day.month.year,
                        // which Convert.ToDateTime and DateTime.Parse then read with the current
                        // culture. WjMonat and the calendar fields are taken from that date after
                        // BuchungsDatumTag_Pruefung has been called, and the voucher date is set
                        // equal to it.
                        var buchungsdatum = item[index].Replace("\"", string.Empty);
                        var splitt = buchungsdatum.Split('-');
                        var jahr = splitt[0];
                        var monat = splitt[1];
                        var tag = splitt[2];
                        buchung.BUCHUNGSDATUMTAG = tag + "." + monat + "." + jahr;
                        buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);
                        buchung.WjMonat = Convert.ToInt32(Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month);
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDBelegeSH", out index))
                    {
                        // Voucher numbers are the raw ObjectIDBelegeSH and ObjectIDRootSH values;
                        // they are not looked up in Dict_ObjectID.
                        buchung.BELEGNR = item[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ObjectIDRootSH", out index))
                    {
                        buchung.BELEGNR2 = item[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out index))
                    {
                        buchung.BUCHUNGSTEXT = item[index].Replace("\"", "").Replace(";","");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BetragSoll", out index))
                    {
                        buchung.BetragSoll= Convert.ToDouble(item[index].Replace("\"", string.Empty));
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BetragHaben", out index))
                    {
                        buchung.BetragHaben = Convert.ToDouble(item[index].Replace("\"", string.Empty));
                    }

                    // The signed amount is debit minus credit, rounded to two places: debit 100
                    // and credit 0 give 100, while debit 0 and credit 25.5 give -25.5. Postings
                    // whose amount comes to 0 are dropped.
                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);
                    if (buchung.BETRAG == 0) continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SV", out index))
                    {
                        skr_sv = item[index].Replace("\"", "");
                    }

                    // SV equal to wahr, in any case, marks an opening balance with key 7, and the
                    // counter account follows the range KONTO falls in. If customers started at
                    // 10000 and suppliers at 70000, account 70001 would get Neu_Skr_Sv_Kred, 10001
                    // Neu_Skr_Sv_Deb and 1200 Neu_Skr_Sv_Sach.
                    if (skr_sv.ToLower().Equals("wahr"))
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
                        // Every other posting is booked against the clearing account with key 4.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // Same error handling as in Kontenstamm: OK skips the row, and any other
                    // answer stops reading further postings.
                    if (buchung.ErrorResult(ex, anzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            zeilen.Clear();
        }
        #endregion Einlesevorgang
    }
}
