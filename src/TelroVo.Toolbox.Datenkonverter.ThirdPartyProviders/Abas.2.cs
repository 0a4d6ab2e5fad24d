/*
 * Reads an export made of buchungen_r.csv, kontenstamm_h.csv, three *salden_r.csv balance lists
 * and index*.xml files into the converter's client record and its account, booking and balance
 * lists. CanConvert and SetControls decide whether this provider applies to a folder.
 * MandantenstammAusWirtschaftsjahr builds the client record and the person-account lengths from
 * that folder. DatenEinlesen then locates the files and calls the master-data readers before the
 * booking and balance readers, because the balance readers take their labels from
 * Dict_Beschriftungen, which only the master-data readers fill. Each CSV row is turned into one
 * object and its account is converted through the old chart. Bookings from buchungen_r.csv are all
 * posted against the configured clearing account, and a row that throws asks the user through
 * ErrorResult whether to go on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Globalization;
using System.Xml;
using System.Text;
using TelroVo.Toolbox.Datenkonverter;
using TelroVo.Toolbox.Common.Parameter;
using static TelroVo.Toolbox.Common.Parameter.Faktoren;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary> abas as a CSV format </summary>
    public class Abas : IThirdPartyProvider
    {
        /// <summary> Tatsächliche Format Codierung übergeben </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Constant label for the preparation mode; Buchungen_R and the balance readers do post
        /// against faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public String Aufbereitungsart { get { return "Verrechnungskonto"; } }

        /// <summary>
        /// Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung are the only
        /// settable flags here; all the other flags return constants, and none of these bools is
        /// read inside this class.
        /// </summary>
        public bool Automatically { get; set; } = false;

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }


        /// <summary>
        /// The chk_ pairs are fixed. Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren,
        /// Sachkonten and SaldenListen are enabled and checked. Mandant is checked but not enabled.
        /// Anlagenbuchhaltung and OpListen are neither.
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

        public bool chk_SaldenListen_Enabled { get { return true; } }

        public bool chk_SaldenListen_Checked { get { return true; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// Only prepending a prefix is offered and preselected, and replacing is neither enabled
        /// nor checked. The readers below prepend faktoren.Praefix_Debitor or Praefix_Kreditor when
        /// faktoren.Praefix_Personen_Voranstellen is set.
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return true; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false;  } }

        public bool Praefix_Chk_Voranstellen_Enabled { get {return true; } }

        /// <summary>
        /// Prefix for customer accounts. Buchungen_R puts the configured prefix in front itself.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }

        /// <summary>
        /// Prefix for supplier accounts. Buchungen_R puts the configured prefix in front itself.
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }


        /// <summary>
        /// The class has no ToString override, so this is the full type name,
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Abas". Callers below take
        /// Split('.').Last() of it, which gives "Abas", as the provider name.
        /// </summary>
        public string NameDerKlasse => ToString();


        /// <summary>
        /// Returns true only when the given paths contain all four kinds of file. An empty sequence
        /// gives false, and extra, unrelated paths do no harm.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Buchungen = "buchungen_r.csv";
            string Stammdaten = "kontenstamm_h.csv";
            string Saldenlisten = "sachkontensalden_r.csv";
            // The three CSV names must match exactly after lowercasing, but this one only has to
            // occur in the name, so "index.xml" or "Index_2.xml" both count.
            string Mandantendaten = "index";

            bool Buchungen_ = false;
            bool Stammdaten_ = false;
            bool Saldenlisten_ = false;
            bool Mandanten_ = false;

            foreach (string str in FremdanbieterInfos)
            {
                // FileInfo is used only to cut the file name off the path; the file does not have
                // to exist.
                FileInfo file = new FileInfo(str);

                if (file.Name.ToLower().Equals(Buchungen))
                {
                    Buchungen_ = true;
                    continue;
                }

                if (file.Name.ToLower().Equals(Stammdaten))
                {
                    Stammdaten_ = true;
                    continue;
                }

                if (file.Name.ToLower().Equals(Saldenlisten))
                {
                    Saldenlisten_ = true;
                    continue;
                }


                if (file.Name.ToLower().Contains(Mandantendaten))
                {
                    Mandanten_ = true;
                }
            }

            // Non-short-circuit & makes no difference here, since all four flags are already
            // computed plain bools.
            return (Buchungen_ & Stammdaten_ & Mandanten_ & Saldenlisten_);
        }




        /// <summary>
        /// Returns a fresh list holding one provider name each time it is called.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> results = new List<string>();
            results.Add("abas");
            return results;
        }




        /// <summary>
        /// True only when ProviderName equals the single embedded name exactly; the == comparison
        /// is case-sensitive and ordinal, so a differently cased name gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool results = false;


            List<string> EmbeddedProviders = EmbeddedProvider();
            foreach (string str in EmbeddedProviders)
            {
                if (str == ProviderName)
                {
                    results = true;
                    break;
                }
            }


            return results;
        }


        #region Zonen zum Bearbeiten





        #region Mandantenstamm

        /// <summary>
        /// Einlesen der Daten der Wirtschaftsjahre.
        /// Einige Daten werden mit anderen Klassen eingelesen.
        /// Aber die restlichen Daten kommen aus diesem Bereich hier!
        /// </summary>
        /// <param name="ProviderName">Name des Fremdanbieters</param>
        /// <param name="PathZeitraum">Pfad zur Wirtschaftsjahre Datei</param>
        /// <param name="ErkennungArt">manuell oder eingebettet</param>
        /// <param name="faktoren">Alle GUI und ini Faktoren wie Ordnerpfade und ect.</param>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Only the manual path uses the checker; it also shows the error dialog below.
            Analyse equalCheck = new Analyse();

            List<Mandantenstamm> results = new List<Mandantenstamm>();

            List<string> result_AnzahlJahre = new List<string>();


            // This single record is filled by every step below and is the only element of the
            // returned list. Each return path, including the final one, adds it exactly once.
            Mandantenstamm mandantenstamm = new Mandantenstamm();



            // Any value other than "manuell", including null, counts as embedded recognition and
            // passes without a check.
            if (ErkennungArt == "manuell")
            {
                //Prüfung mit xslt Datei!
                equalCheck.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
                //Bei der eingebetteten Erkennung müssen wir nichts checken.
                mandantenstamm.Result = true;



            // If the check failed and the user answers OK, the record comes back at once with an
            // empty Mandantennummer. Any other answer skips the else branch and falls through to
            // the end, so the record is still returned, with Result false and without the folder
            // having been read.
            if (mandantenstamm.Result == false)
            {
                if (equalCheck.ErrorResult(ProviderName) == DialogResult.OK)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    results.Add(mandantenstamm);
                    return results;
                }
            }
            else
            {
                // Searches every subfolder of PathZeitraum. With two or more buchungen_r.csv files
                // the count and the short class name go to Error_AnzahlJahre_Result, and the
                // record returns with Result false and an empty Mandantennummer. Zero or one file
                // continues.
                result_AnzahlJahre = Directory.EnumerateFiles(PathZeitraum, "buchungen_r.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (result_AnzahlJahre.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(result_AnzahlJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    result_AnzahlJahre.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;

                    mandantenstamm.Result = false;
                    results.Add(mandantenstamm);

                    return results;
                }


                //--------------------------------------


                #region "index*.xml"

                try
                {
                    // Every index*.xml below the folder is read. Each DataSupplier element
                    // overwrites the same fields of the one record, so with several files or
                    // elements the last one read wins.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
                    {
                        FileInfo fileinfo = new FileInfo(file);

                        string ordner = fileinfo.Directory.Name;

                        List<string> results_Nummer_Name_Person = new List<string>();

                        XmlDocument xd_index = new XmlDocument();
                        // With no resolver, loading fetches no external DTDs or entities.
                        xd_index.XmlResolver = null;
                        xd_index.Load(fileinfo.FullName);
                        XmlNodeList nodeList_index_xml = xd_index.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int n = 0; n < nodeList_index_xml.Count; n++)
                        {
                            // Removing every "/" turns each closing tag into a copy of its opening
                            // tag. It also deletes any slash inside the values themselves.
                            results_Nummer_Name_Person.Add(nodeList_index_xml[n].InnerXml.Replace("/", ""));
                        }

                        for (int wd = 0; wd < results_Nummer_Name_Person.Count; wd++)
                        {
                            string[] bereich = { "<Name>", "<Location>", "<Comment>"};
                            // Worked split: "<Name>A &amp;
                            // B<Name><Location>Town<Location><Comment>x<Comment>" gives ["", "A
                            // &amp; B", "", "Town", "", "x", ""]. So index 1 is the name and index
                            // 3 the location, provided Name comes first and Location directly
                            // after it.
                            string[] stringSeparators = results_Nummer_Name_Person[wd].Split(bereich, StringSplitOptions.None);

                            // InnerXml keeps the escaped ampersand, so "A &amp; B" becomes "A und
                            // B".
                            string name1 = stringSeparators[1].Replace("&amp;", "und");
                            string ort1 = stringSeparators[3];

                            // Beraternummer is fixed at "0". The name serves as both Name1 and
                            // Kurzbezeichnung, and PathOriginalFibu is the folder that holds the
                            // XML file.
                            mandantenstamm.Beraternummer = "0";
                            mandantenstamm.Name1 = name1;
                            mandantenstamm.Kurzbezeichnung = name1;
                            mandantenstamm.Ort = ort1;
                            mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName; ;

                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            
                            mandantenstamm.Result = true;
                        }
                    }
                }
                catch (Exception e)
                {
                    // A failing XML file, or a DataSupplier with fewer than four split parts,
                    // shows the message and stops the XML loop. The account-file step below still
                    // runs, and the record keeps whatever earlier elements had set.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion



                try
                {
                    List<string> result_kontenstamm = new List<string>();
                    List<string> log_lines = new List<string>();

                    List<int> lengthen_finanzbuchhaltung = new List<int>();
                    List<int> lengthen_debitoren = new List<int>();
                    List<int> lengthen_kreditoren = new List<int>();

                    List<int> lengthen_überhaupt = new List<int>();


                    // Only the first kontenstamm_h.csv found is read, using the class encoding.
                    result_kontenstamm = Directory.EnumerateFiles(PathZeitraum, "kontenstamm_h.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (result_kontenstamm.Count > 0)
                    {
                        // Column 1 holds the row kind ("konto", "kunde" or "lieferant"), column 2
                        // the account number and column 4 the description that the searches below
                        // compare against.
                        int echtesKonto = 4;
                        int altesKonto = 2;

                        // Mapping of the searches below: banka comes from a description starting
                        // "bank", wechsel_nr_kde from "ford. aus lief. u. leist.",
                        // wechnr_liefuleist from "geldtransit", kasse from "kasse" and
                        // verb_lief_leist from "verb. aus lief. u. leist.". transbankeigene is not
                        // searched for.
                        string banka = string.Empty;
                        string wechnr_liefuleist = string.Empty;
                        string transbankeigene = string.Empty;
                        string verb_lief_leist = string.Empty;
                        string wechsel_nr_kde = string.Empty;
                        string kasse = string.Empty;

                        log_lines = File.ReadAllLines(result_kontenstamm[0], encoding).ToList();

                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            // Each of the five scans takes the first "konto" row whose lowercased
                            // description starts with the text and then stops. Going through Int64
                            // drops leading zeros, so "001800" becomes "1800". Because & does not
                            // short-circuit, column 4 is read on every row, so each line needs at
                            // least five fields or the whole block jumps to the catch below. A
                            // non-integer number there ends the block the same way.
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" &
                                log_lines[i].Split(';').ElementAt(echtesKonto).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                banka = log_lines[i].Split(';').ElementAt(altesKonto).Replace("\"", string.Empty);
                                banka = Convert.ToString(Convert.ToInt64(banka));
                                break;
                            }
                        }

                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" &
                                log_lines[i].Split(';').ElementAt(echtesKonto).Replace("\"", string.Empty).ToLower().StartsWith("ford. aus lief. u. leist."))
                            {
                                wechsel_nr_kde = log_lines[i].Split(';').ElementAt(altesKonto).Replace("\"", string.Empty);
                                wechsel_nr_kde = Convert.ToString(Convert.ToInt64(wechsel_nr_kde));
                                break;
                            }
                        }

                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" &
                                log_lines[i].Split(';').ElementAt(echtesKonto).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                wechnr_liefuleist = log_lines[i].Split(';').ElementAt(altesKonto).Replace("\"", string.Empty);
                                wechnr_liefuleist = Convert.ToString(Convert.ToInt64(wechnr_liefuleist));
                                break;
                            }
                        }

                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" &
                                log_lines[i].Split(';').ElementAt(echtesKonto).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kasse = log_lines[i].Split(';').ElementAt(altesKonto).Replace("\"", string.Empty);
                                kasse = Convert.ToString(Convert.ToInt64(kasse));
                                break;
                            }
                        }

                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" &
                                log_lines[i].Split(';').ElementAt(echtesKonto).Replace("\"", string.Empty).ToLower().StartsWith("verb. aus lief. u. leist."))
                            {
                                verb_lief_leist = log_lines[i].Split(';').ElementAt(altesKonto).Replace("\"", string.Empty);
                                verb_lief_leist = Convert.ToString(Convert.ToInt64(verb_lief_leist));
                                break;
                            }
                        }

                        // SkrParameter receives the found numbers by position. A search that found
                        // nothing passes an empty string in its place.
                        mandantenstamm.SkrParameter(mandantenstamm, banka, wechsel_nr_kde, wechnr_liefuleist, kasse, transbankeigene, string.Empty, verb_lief_leist);
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";

                    }


                    // log_lines is still empty when no kontenstamm_h.csv was found. In that case
                    // all the length lists stay empty before Personen_Laengen is called.
                    if (log_lines.Count > 0)
                    {
                        for (int i = 0; i < log_lines.Count; i++)
                        {
                            if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "kunde")
                            {
                                string kunde = log_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty);

                                double kundeLength;
                                // Lengths are counted after double parsing, so leading zeros do
                                // not count: "00042" counts as 2. A value that does not parse is
                                // left out of both lists.
                                if (double.TryParse(kunde, out kundeLength))
                                {
                                    kunde = kundeLength.ToString();

                                    lengthen_debitoren.Add(kunde.Length);
                                    lengthen_überhaupt.Add(kunde.Length);
                                }
                            }

                            else if (log_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "lieferant")
                            {
                                string lieferant = log_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty);

                                double lieferantLength;
                                if (double.TryParse(lieferant, out lieferantLength))
                                {
                                    lieferant = lieferantLength.ToString();

                                    lengthen_kreditoren.Add(lieferant.Length);
                                    lengthen_überhaupt.Add(lieferant.Length);
                                }
                            }
                        }
                    }


                    // Personen_Laengen receives the customer lengths, the supplier lengths and
                    // both combined. If it leaves Result false, the record returns with an empty
                    // Mandantennummer.
                    mandantenstamm.Personen_Laengen(mandantenstamm, lengthen_debitoren, lengthen_kreditoren, lengthen_überhaupt);
                    if (mandantenstamm.Result == false)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        results.Add(mandantenstamm);
                        return results;
                    }


                    // Once a person-account length is known, minimum, maximum and overall length
                    // each grow by one digit, so 5 becomes 6. The lengths above were counted
                    // without the prefix that DebitorenStamm and KreditorenStamm can prepend.
                    if (string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten) == false)
                    {
                        mandantenstamm.Laenge_Debitoren_Min = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Min) + 1);
                        mandantenstamm.Laenge_Kreditoren_Min = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Min) + 1);

                        mandantenstamm.Laenge_Debitoren_Max = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Max) + 1);
                        mandantenstamm.Laenge_Kreditoren_Max = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Max) + 1);

                        mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt64(mandantenstamm.LaengePersonenkonten) + 1);

                        mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }


                    lengthen_überhaupt.Clear();
                    result_kontenstamm.Clear();
                    log_lines.Clear();
                }
                catch (Exception)
                {
                }


                // If a dtb_mandant2.csv exists, all paths found are handed to
                // MandantenstammGespeichert. This runs even when the account-file block above
                // ended in its catch.
                List<string> result_mandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (result_mandant.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, result_mandant);
                }
            }

            



            results.Add(mandantenstamm);
            return results;
        }
        #endregion


        #region Stammdaten
        /// <summary>
        /// Hier Stammdaten und auch Bewegungsdaten einlesen
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A path stays empty when its file is missing or its option is off, and an empty path
            // skips that reader below.
            string path_Sachkonten = String.Empty;
            string path_Debitoren = String.Empty;
            string path_Kreditoren = String.Empty;
            string path_Buchungen = String.Empty;

            string path_saldoSachkonten = String.Empty;
            string path_saldoDebitoren = String.Empty;
            string path_saldoKreditoren = String.Empty;


            #region Dateinamen Set mit Pfad

            // Every CSV below faktoren.Path_Import is matched by its lowercased name. If the same
            // name occurs in several folders, the last one enumerated wins.
            foreach (string files in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo file = new FileInfo(files);

                string checkInput = file.Name.ToLower();

                // kontenstamm_h.csv feeds all three master-data readers; each picks its own rows
                // by column 1.
                if (checkInput.Equals("kontenstamm_h.csv"))
                {
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        if (faktoren.Chk_Sachkonten)
                            path_Sachkonten = file.FullName;

                        if (faktoren.Chk_Debitoren)
                            path_Debitoren = file.FullName;

                        if (faktoren.Chk_Kreditoren)
                            path_Kreditoren = file.FullName;
                    }
                }


                else if (checkInput.Equals("buchungen_r.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        path_Buchungen = file.FullName;
                }

                else if (checkInput.Equals("sachkontensalden_r.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                        path_saldoSachkonten = file.FullName;
                }

                else if (checkInput.Equals("kundensalden_r.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                        path_saldoDebitoren = file.FullName;
                }

                else if (checkInput.Equals("lieferantensalden_r.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                        path_saldoKreditoren = file.FullName;
                }
            }
            #endregion


            //Unterkonten
            long multiplikator = 0;
            // multiplikator is 10 to the power of (length − 4): length 4 gives 1, length 6 gives
            // 100 and length 15 gives 10^11. Any other length leaves it at 0, which turns every
            // key below into "0".
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            {
                multiplikator = 1;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            {
                multiplikator = 10;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            {
                multiplikator = 100;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            {
                multiplikator = 1000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            {
                multiplikator = 10000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            {
                multiplikator = 100000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            {
                multiplikator = 1000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
            {
                multiplikator = 10000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
            {
                multiplikator = 100000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
            {
                multiplikator = 1000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
            {
                multiplikator = 10000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
            {
                multiplikator = 100000000000;
            }

            // Scales each of the old chart's SV accounts to the old account length and registers
            // it in dictSkipkonten. For example, a value of 1234 at length 6 gives the key
            // "123400". The ContainsKey guards keep Add from throwing when two values coincide or
            // when the same Kontenrahmen is read a second time. Buchungen_R and the balance
            // readers test rows against this dictionary through SkipKonto_Check.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * multiplikator), 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * multiplikator)))
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * multiplikator), 0);


            // These two keys are added as they stand, without scaling.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99001"))
                kontenrahmen_Alt.dictSkipkonten.Add("99001", 0);
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99002"))
                kontenrahmen_Alt.dictSkipkonten.Add("99002", 0);



            // Debitoren and Kreditoren run before Sachkonten, so when a converted number is
            // shared, Dict_Beschriftungen keeps the person account's short name. All three must
            // finish before the balance readers, which take their labels from that dictionary.
            if (!string.IsNullOrEmpty(path_Debitoren)) DebitorenStamm(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(path_Kreditoren)) KreditorenStamm(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(path_Sachkonten)) SachkontenStamm(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);


            //Dann die Bewegungsdaten
            if (!string.IsNullOrEmpty(path_Buchungen))
            {
                // Bookings run after the master data but before the balances; the balance readers
                // append their carry-forward bookings to the same ListeBuchung.
                Buchungen_R(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                // If faktoren.Abbruch is set when the booking reader returns, no balance list is
                // read.
                if (faktoren.Abbruch)
                    return;
            }


            // Each balance file is read only when it was found and faktoren.Chk_Saldenlisten is
            // set.
            if (!string.IsNullOrEmpty(path_saldoSachkonten)) Salden_Sachkonten(path_saldoSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(path_saldoDebitoren)) Salden_Debitoren(path_saldoDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(path_saldoKreditoren)) Salden_Kreditoren(path_saldoKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }







        #endregion


        #region Stammdaten Debitoren
        /// <summary>
        /// Looked up by the person account's AltKonto, after prefixing and normalising. A value
        /// found there becomes VERDICHTKONTO and is then converted and widened. Both dictionaries
        /// are instance fields, so their entries persist across DatenEinlesen calls on the same
        /// instance.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Maps a converted KONTO to its KURZBEZ. The first entry for a number wins, and the
        /// balance readers use it to label their rows.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Turns each "kunde" row of kontenstamm_h.csv into a Personenkonto and appends it to
        /// ListeStammDebitoren. Rows of any other kind produce nothing.
        /// </summary>
        private void DebitorenStamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inputLines = new List<string[]>();

            // PrepareData is given ";" as separator and the class encoding, and yields one field
            // array per row.
            inputLines = PrepareData(path, new string[] { ";" }, encoding);

            // jj is the 1-based row number passed to ErrorResult. It counts every row, including
            // the ones that are skipped.
            int jj = 0;
            foreach (string[] lines in inputLines)
            {
                jj++;
                Personenkonto DEB = new Personenkonto();
                try
                {
                    //********************Festwerte********************
                    DEB.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    DEB.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (lines[1].Replace("\"", "").ToLower().Equals("kunde"))    //Debitor
                    {
                        DEB.AltKonto = lines[2].Replace("\"", "");

                        //Präfix voranstellen
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The prefix is added before parsing, so its zeros survive while the
                            // raw value's leading zeros do not. With Praefix_Debitor "1", "00042"
                            // becomes "100042"; without a prefix it becomes "42".
                            DEB.AltKonto = faktoren.Praefix_Debitor + DEB.AltKonto;
                        }

                        double number;
                        if (double.TryParse(DEB.AltKonto, out number))
                        {
                            DEB.AltKonto = number.ToString();
                        }

                        // Maps the old person-account number into the new chart; the result can
                        // come back as text that is not a number.
                        DEB.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(DEB.AltKonto, faktoren.KrWechselAktiv);

                        double TestNummer_Deb;
                        // A non-numeric result goes, marked Abgelehnt, to the static hint list on
                        // ThirdPartyProvidersImport, but only while no chart change is active.
                        // With KrWechselAktiv the row is dropped without a note.
                        if (!double.TryParse(DEB.KONTO, out TestNummer_Deb))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                DEB.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(DEB);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        // Example: KONTO "10042" with a factor of 10 becomes "100420". A factor of
                        // 1 or less leaves the number unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            DEB.KONTO = Convert.ToString(Convert.ToInt64(DEB.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // A number outside Neu_Skr_Von_Debitoren..Neu_Skr_Bis_Debitoren goes to
                        // the hint list if the user answers OK. Any other answer returns at once,
                        // leaving the later rows unread and the list unsorted.
                        if (Convert.ToInt64(DEB.KONTO) < faktoren.Neu_Skr_Von_Debitoren
                            || Convert.ToInt64(DEB.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (DEB.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(DEB);
                                continue;
                            }
                            else
                                return;
                        }

                        // The end-trimmed description in column 4 serves as both the long and the
                        // short name.
                        DEB.BEZEICHNUNG = lines[4].Replace("\"", "").TrimEnd();
                        DEB.KURZBEZ = lines[4].Replace("\"", "").TrimEnd();


                        String Verdichting = string.Empty;
                        // Only when Dict_Verdichtung holds the AltKonto is a compression account
                        // set; it is converted through the chart and then widened with faktoren.
                        if (Dict_Verdichtung.ContainsKey(DEB.AltKonto)) Verdichting = Dict_Verdichtung[DEB.AltKonto];
                        DEB.VERDICHTKONTO = Verdichting;
                        if (!string.IsNullOrEmpty(DEB.VERDICHTKONTO))
                        {
                            DEB.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(DEB.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            DEB.VerdichtungskontoErweitern(Convert.ToInt64(DEB.VERDICHTKONTO), faktoren);
                        }

                        DEB.TypKonto = "D";

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(DEB);

                        // Keeps the first short name for each KONTO; later accounts with the same
                        // number do not replace it.
                        if (!Dict_Beschriftungen.ContainsKey(DEB.KONTO)) Dict_Beschriftungen.Add(DEB.KONTO, DEB.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // OK moves on to the next row, and any other answer abandons the rest of the
                    // file, including the sort.
                    if (DEB.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }


            inputLines.Clear();


            try
            {
                // Sorts numerically, including entries added by earlier calls. A non-numeric KONTO
                // makes OrderBy throw, and the list then keeps its previous order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {

            }
        }
        #endregion


        #region Stammdaten Kreditoren
        /// <summary>
        /// Mirrors DebitorenStamm for "lieferant" rows, with Praefix_Kreditor, the
        /// Neu_Skr_Von_Kreditoren..Neu_Skr_Bis_Kreditoren range, "Kreditoren" in the range message
        /// and TypKonto "K", appending to ListeStammKreditoren.
        /// </summary>
        private void KreditorenStamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inputLines = new List<string[]>();

            inputLines = PrepareData(path, new string[] { ";" }, encoding);

            int jj = 0;
            foreach (string[] lines in inputLines)
            {
                jj++;
                Personenkonto KRE = new Personenkonto();
                try
                {
                    //********************Festwerte********************
                    KRE.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    KRE.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (lines[1].Replace("\"", "").ToLower().Equals("lieferant"))    //Kreditor
                    {
                        KRE.AltKonto = lines[2].Replace("\"", "");

                        //Präfix voranstellen
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // Prefix before parsing: Praefix_Kreditor "7" and "00042" give
                            // "700042".
                            KRE.AltKonto = faktoren.Praefix_Kreditor + KRE.AltKonto;
                        }

                        double number;
                        if (double.TryParse(KRE.AltKonto, out number))
                        {
                            KRE.AltKonto = number.ToString();
                        }

                        KRE.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(KRE.AltKonto, faktoren.KrWechselAktiv);

                        double TestNummer_Kre;
                        // Non-numeric result: rejected with a note only without a chart change;
                        // with KrWechselAktiv the row is dropped without a note.
                        if (!double.TryParse(KRE.KONTO, out TestNummer_Kre))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                KRE.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(KRE);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }

                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                            KRE.KONTO = Convert.ToString(Convert.ToInt64(KRE.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // An out-of-range number after multiplying either goes to the hint list
                        // (OK) or stops the reader.
                        if (Convert.ToInt64(KRE.KONTO) < faktoren.Neu_Skr_Von_Kreditoren
                            || Convert.ToInt64(KRE.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (KRE.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(KRE);
                                continue;
                            }
                            else
                                return;
                        }

                        KRE.BEZEICHNUNG = lines[4].Replace("\"", "").TrimEnd();
                        KRE.KURZBEZ = lines[4].Replace("\"", "").TrimEnd();


                        String Verdichting = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(KRE.AltKonto)) Verdichting = Dict_Verdichtung[KRE.AltKonto];
                        KRE.VERDICHTKONTO = Verdichting;
                        if (!string.IsNullOrEmpty(KRE.VERDICHTKONTO))
                        {
                            KRE.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(KRE.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            KRE.VerdichtungskontoErweitern(Convert.ToInt64(KRE.VERDICHTKONTO), faktoren);
                        }

                        KRE.TypKonto = "K";  


                        thirdPartyProvidersImport.ListeStammKreditoren.Add(KRE);

                        // Shares the dictionary with the customer and ledger accounts, so a
                        // supplier number already used by a customer keeps the customer's name.
                        if (!Dict_Beschriftungen.ContainsKey(KRE.KONTO)) Dict_Beschriftungen.Add(KRE.KONTO, KRE.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    if (KRE.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {

            }
        }

        #endregion


        #region Stammdaten Sachkonten
        /// <summary>
        /// Reads the "konto" rows into Sachkonto objects, and into Unterkonto objects when the
        /// converted number carries a sub-account. Unlike the person accounts there is no prefix
        /// and no multiplier; Sachkonto_Nummern_Erweitern widens the number instead. Rows are first
        /// collected in listSK so that duplicate numbers can be dropped.
        /// </summary>
        private void SachkontenStamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Sachkonto> listSK = new List<Sachkonto>();

            List<string[]> inputLines = new List<string[]>();

            inputLines = PrepareData(path, new string[] { ";" }, encoding);


            int jj = 0;
            foreach (string[] lines in inputLines)
            {
                jj++;
                Sachkonto SK = new Sachkonto();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    //********************Festwerte********************
                    SK.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    SK.MANDANT = faktoren.Mandant_Nummer_Neu;
                    if (lines[1].Replace("\"", "").ToLower().Equals("konto"))
                    {
                        SK.AltKonto = lines[2].Replace("\"", "");

                        double number;
                        if (double.TryParse(SK.AltKonto, out number))
                        {
                            SK.AltKonto = number.ToString();
                        }

                        // The labels are taken before conversion so that a sub-account can receive
                        // the description.
                        SK.BEZEICHNUNG = lines[4].Replace("\"", "").TrimEnd();
                        SK.KURZBEZ = lines[4].Replace("\"", "").TrimEnd();

                        SK.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(SK.AltKonto, faktoren.KrWechselAktiv);

                        // The converted number can carry a sub-account after a dot. For example,
                        // "1200.01" leaves KONTO "1200" and passes "01" with the description to
                        // UnterkontoSachkontoErmitteln. The main account's labels are then
                        // cleared.
                        String[] Kontoparts = SK.KONTO.Split('.');
                        if (Kontoparts.Length > 1)
                        {
                            SK.KONTO = Kontoparts[0];
                            UKTO.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Kontoparts[1], SK.BEZEICHNUNG, Kontoparts[0]);
                            SK.KURZBEZ = "";
                            SK.BEZEICHNUNG = "";
                        }

                        double TestNummer_SK;
                        // Only numeric numbers are widened. A non-numeric one is always skipped,
                        // but goes to the static hint list as Abgelehnt only while no chart change
                        // is active.
                        if (double.TryParse(SK.KONTO, out TestNummer_SK))
                        {
                            SK.Sachkonto_Nummern_Erweitern(SK, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                SK.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(SK);
                            }

                            continue;
                        }



                        // The comparison uses the converted and widened number, not the raw value.
                        if (SK.KONTO == "90800")
                        {
                            SK.KONTENART = "0";
                            SK.SATZART = "KA";
                        }

                        SK.TypKonto = "S";

                        listSK.Add(SK);

                        // For a main account split off a sub-account this stores an empty label,
                        // since KURZBEZ was cleared above.
                        if (!Dict_Beschriftungen.ContainsKey(SK.KONTO)) Dict_Beschriftungen.Add(SK.KONTO, SK.KURZBEZ);
                        // Only an Unterkonto whose SATZARTUKTO reads "UK" after the step above is
                        // stored.
                        if (UKTO.SATZARTUKTO == "UK")
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(UKTO);
                    }
                }
                catch (Exception ex)
                {
                    if (SK.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();

            // Grouping keeps the first row for each KONTO in the order the numbers first appear;
            // for example, two rows that both convert to "1200" keep only the first. Entries
            // already in ListeStammSachkonten from earlier calls are not checked against.
            foreach (var item in (from k in listSK
                                  group k by k.KONTO into kontoDoppelt
                                  select kontoDoppelt))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(item.First());
            }
            listSK.Clear();

            try
            {
                // Sub-accounts are ordered by main account and then by their own number. If either
                // sort throws on a non-numeric value, a message is shown and the list concerned
                // keeps its order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }
        #endregion


        #region Bewegungsdaten Buchungen
        /// <summary>
        /// Turns each row of buchungen_r.csv into at most one Buchung posted against the clearing
        /// account. A row needs at least 48 fields, and 49 when it has 50, or the index error goes
        /// to ErrorResult.
        /// </summary>
        private void Buchungen_R(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // en-US parsing means amounts use "." as the decimal separator whatever the machine's
            // culture is.
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> inputLines = PrepareData(path, new string[] { ";" }, encoding);
            int pp = 0;
            foreach (string[] lines in inputLines)
            {
                pp++;
                Buchung BU = new Buchung();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    // Rows whose first field starts with "sn1" are skipped before anything else is
                    // read.
                    if (lines[0].Replace("\"", "").ToLower().StartsWith("sn1"))
                        continue;

                    //********************Festwerte********************                    
                    BU.MANDANT = faktoren.Mandant_Nummer_Neu;


                    //********************Klasse Buchungsdaten mit Daten füllen********************
                    BU.TypKonto = lines[31].Replace("\"", "");
                    // Column 31 holds the row kind that chooses the prefix, and column 32 holds
                    // the raw account.
                    BU.AltKonto = lines[32].Replace("\"", "");

                    //Präfix voranstellen bei Personenkonten!
                    if (faktoren.Praefix_Personen_Voranstellen && BU.TypKonto.ToLower() == "lieferant")
                    {
                        // The prefixes here follow the prefix setting, the same way as in the
                        // master data and the balance lists.
                        BU.AltKonto = faktoren.Praefix_Kreditor + BU.AltKonto;
                    }
                    else if (faktoren.Praefix_Personen_Voranstellen && BU.TypKonto.ToLower() == "kunde")
                    {
                        BU.AltKonto = faktoren.Praefix_Debitor + BU.AltKonto;
                    }

                    // Parsing drops leading zeros that are not part of a prefix, so "00042"
                    // becomes "42".
                    double number;
                    if (double.TryParse(BU.AltKonto, out number))
                    {
                        BU.AltKonto = number.ToString();
                    }

                    // Ermitteln_Konto works from faktoren, the old chart and the empty Unterkonto.
                    // A booking it marks Abgelehnt goes to the static hint list and is not
                    // imported.
                    BU.KONTO = BU.Ermitteln_Konto(faktoren, kontenrahmen_Alt, UKTO).ToString();

                    if (BU.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(BU);
                        continue;
                    }


                    // The skip test uses the old, unconverted number, in its integer form when
                    // numeric, so it matches the keys DatenEinlesen put into dictSkipkonten.
                    bool skipKonten = false;
                    double TestNummer;
                    if (double.TryParse(BU.AltKonto, out TestNummer))
                    {
                        skipKonten = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(BU.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonten = kontenrahmen_Alt.SkipKonto_Check(BU.AltKonto);
                    }

                    if (skipKonten)
                        continue;


                    // Column 10 holds the fiscal month. BuchungsMonat turns it into a date, which
                    // is written as a short date and parsed back in the same current culture to
                    // get the calendar month and year.
                    BU.WjMonat = Convert.ToInt32(lines[10].Replace("\"", string.Empty));

                    BU.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(BU.WjMonat)).ToShortDateString();
                    BU.KaldenderJahrMonat = DateTime.Parse(BU.BUCHUNGSDATUMTAG).Month.ToString();
                    BU.KaldenderJahrJahr = DateTime.Parse(BU.BUCHUNGSDATUMTAG).Year.ToString();

                    // Column 17 holds the voucher number and column 15 the voucher date, which
                    // Convert.ToDateTime parses in the current culture before it is checked
                    // against the booking day.
                    BU.BELEGNR = lines[17].Replace("\"", "");
                    BU.BELEGDATUM = lines[15].Replace("\"", "");
                    BU.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(BU.BELEGDATUM), faktoren);

                    // Column 38, end-trimmed, becomes free field 3, and column 3 becomes the
                    // booking text.
                    BU.BU_FREIESFELD3 = lines[38].Replace("\"", string.Empty).TrimEnd();
                    BU.BUCHUNGSTEXT = lines[3].Replace("\"", "");

                    // Every minus sign is removed and the value negated, so a trailing sign works
                    // as well: "12.50-" gives -12.5.
                    string betragsoll = lines[34].Replace("\"", "");
                    if (betragsoll.Contains("-"))
                        BU.BetragSoll = Convert.ToDouble(betragsoll.Replace("-", string.Empty), us) * -1;
                    else
                        BU.BetragSoll = Convert.ToDouble(betragsoll, us);

                    string betraghaben = string.Empty;
                    // Rows with exactly 50 fields hold the credit amount in column 48; all others
                    // hold it in column 47.
                    if (lines.Count() == 50)
                    {
                        betraghaben = lines[48].Replace("\"", "");
                    }
                    else
                    {
                        betraghaben = lines[47].Replace("\"", "");
                    }

                    if (betraghaben.Contains("-"))
                        BU.BetragHaben = Convert.ToDouble(betraghaben.Replace("-", string.Empty), us) * -1;
                    else
                        BU.BetragHaben = Convert.ToDouble(betraghaben, us);

                    // BETRAG is debit minus credit, rounded to cents; for example, debit 120.50
                    // and credit 20 give 100.5. A result of exactly zero drops the row.
                    BU.BETRAG = Math.Round(BU.BetragSoll - BU.BetragHaben, 2);


                    if (BU.BETRAG == 0)
                        continue;

                    // Every imported booking gets key "4" and the clearing account as its contra
                    // account.
                    BU.BUCHUNGSSL = "4";
                    BU.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(BU);
                }
                catch (Exception ex)
                {
                    if (BU.ErrorResult(ex, pp) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();
        }
        #endregion


        #region Saldenlisten Sachkonten
        /// <summary>
        /// Reads sachkontensalden_r.csv into Saldo rows for ListeSaldenSachkonten. Columns 8 to 11
        /// hold the account, the opening balance, the debit total and the credit total. When an
        /// opening balance exists and the booking mode is 0, the method also adds a carry-forward
        /// booking.
        /// </summary>
        private void Salden_Sachkonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> inputLines = PrepareData(path, new string[] { ";" }, encoding);
            int jj = 0;
            foreach (string[] lines in inputLines)
            {
                jj++;
                Sachkonto SK = new Sachkonto();
                Saldo SKSALDO = new Saldo();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    //********************Festwerte********************
                    SKSALDO.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    // Balances are dated at the end of the fiscal year and set against the
                    // clearing account.
                    SKSALDO.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    SKSALDO.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Column 8 is trimmed at the start and then normalised like the other account
                    // numbers.
                    SKSALDO.AltKonto = lines[8].Replace("\"", "").TrimStart();
                    double number;
                    if (double.TryParse(SKSALDO.AltKonto, out number))
                    {
                        SKSALDO.AltKonto = number.ToString();
                    }

                    // The integer form goes through the chart. A dotted result keeps only the main
                    // part, so a sub-account's balance counts on its main account. A non-integer
                    // AltKonto throws here and goes to ErrorResult.
                    SKSALDO.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(SKSALDO.AltKonto).ToString(), faktoren.KrWechselAktiv);

                    String[] Kontoparts = SKSALDO.KONTO.Split('.');
                    if (Kontoparts.Length > 1)
                    {
                        SKSALDO.KONTO = Kontoparts[0];
                    }


                    // A skipped account is dropped before its balance is stored, so neither a
                    // balance nor a carry-forward booking results.
                    bool skipKonten = false;
                    double TestNummer;
                    if (double.TryParse(SKSALDO.AltKonto, out TestNummer))
                    {
                        skipKonten = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(SKSALDO.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonten = kontenrahmen_Alt.SkipKonto_Check(SKSALDO.AltKonto);
                    }

                    if (skipKonten)
                        continue;


                    // The opening balance comes from column 9; a leading minus, after trimming,
                    // negates it.
                    if (lines[9].Replace("\"", "").TrimStart().StartsWith("-"))
                        SKSALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        SKSALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").TrimStart(), us);

                    // A negative opening balance goes to EbHaben as a positive value, and a
                    // positive one to EbSoll. For example, -500 gives EbHaben 500 and EbSoll
                    // unset.
                    if (SKSALDO.EbSaldo < 0)
                        SKSALDO.EbHaben = SKSALDO.EbSaldo * -1;
                    else
                        SKSALDO.EbSoll = SKSALDO.EbSaldo;


                    // Column 10 holds the year's debit total and column 11 its credit total, each
                    // negated when it starts with a minus.
                    if (lines[10].Replace("\"", "").TrimStart().StartsWith("-"))
                        SKSALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        SKSALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").TrimStart(), us);

                    if (lines[11].Replace("\"", "").StartsWith("-"))
                        SKSALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        SKSALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").TrimStart(), us);

                    // Worked example: EbSaldo -500, debit 1200 and credit 300 give JahrBewegung
                    // 900 and EndSaldo 400.
                    SKSALDO.JahrBewegung = Math.Round(SKSALDO.JvkzSoll - SKSALDO.JvkZHaben, 2);

                    // SaldoLetzterMonat receives both totals together with faktoren.
                    SKSALDO.SaldoLetzterMonat(SKSALDO.JvkzSoll, SKSALDO.JvkZHaben, faktoren);

                    SKSALDO.EndSaldo = Math.Round(SKSALDO.EbSaldo + SKSALDO.JvkzSoll - SKSALDO.JvkZHaben, 2);

                    // The label comes from the master-data readers; without them it stays empty.
                    String Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(SKSALDO.KONTO)) Beschriftung = Dict_Beschriftungen[SKSALDO.KONTO];
                    SKSALDO.BEZEICHNUNG = Beschriftung;

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(SKSALDO);

                    //Saldovortrag als Buchung
                    if (SKSALDO.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // The carry-forward booking is dated at the start of the fiscal year in
                        // month 1. It is posted against Neu_Skr_Sv_Sach with voucher "SV" and key
                        // "7", and its amount is the signed opening balance, so -500 books -500.
                        Buchung SVBU = new Buchung();
                        SVBU.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        SVBU.WjMonat = 1;
                        SVBU.KaldenderJahrMonat = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Month.ToString();
                        SVBU.KaldenderJahrJahr = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Year.ToString();
                        SVBU.MANDANT = faktoren.Mandant_Nummer_Neu;
                        SVBU.AltKonto = SKSALDO.AltKonto;
                        SVBU.KONTO = SKSALDO.KONTO;

                        skipKonten = false;
                        if (double.TryParse(SVBU.AltKonto, out TestNummer))
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(SVBU.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(SKSALDO.AltKonto);
                        }

                        if (skipKonten)
                            continue;

                        SVBU.BELEGNR = "SV";
                        SVBU.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        SVBU.BUCHUNGSSL = "7";
                        SVBU.BELEGDATUM = SVBU.BUCHUNGSDATUMTAG;
                        SVBU.BETRAG = SKSALDO.EbSaldo;
                        SVBU.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(SVBU);
                    }
                }
                catch (Exception ex)
                {
                    if (SKSALDO.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();

            // A non-numeric KONTO makes the sort fail, and the list keeps file order.
            try
            {
                thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }
        }
        #endregion


        #region Saldenlisten Debitoren
        /// <summary>
        /// Works like Salden_Sachkonten, with these differences: the prefix, the multiplier and
        /// Neu_Skr_Sv_Deb. The balance row is always stored, and a skipped account only suppresses
        /// the carry-forward booking. A dotted chart result is not split.
        /// </summary>
        private void Salden_Debitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> inputLines = PrepareData(path, new string[] { ";" }, encoding);
            // DEBSALDO is declared outside the loop so that the catch can hand the current row's
            // object to ErrorResult; each row replaces it.
            int jj = 0; Saldo DEBSALDO = new Saldo();
            foreach (string[] lines in inputLines)
            {
                jj++;
                Sachkonto SK = new Sachkonto();
                DEBSALDO = new Saldo();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    //********************Klasse Buchungsdaten mit Daten füllen********************

                    DEBSALDO.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    DEBSALDO.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    DEBSALDO.MANDANT = faktoren.Mandant_Nummer_Neu;

                    DEBSALDO.AltKonto = lines[8].Replace("\"", "").TrimStart();
                    //Präfix voranstellen
                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        // The prefix is added before parsing: Praefix_Debitor "1" and "0042" give
                        // "10042".
                        DEBSALDO.AltKonto = faktoren.Praefix_Debitor + DEBSALDO.AltKonto;
                    }

                    double number;
                    if (double.TryParse(DEBSALDO.AltKonto, out number))
                    {
                        DEBSALDO.AltKonto = number.ToString();
                    }

                    // Converted through the chart and then multiplied like the master data, so
                    // balances and master accounts end up with the same numbers and the label
                    // lookup below finds them.
                    DEBSALDO.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(DEBSALDO.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    if (faktoren.Multiplikator_Personenkonten > 1)
                        DEBSALDO.KONTO = Convert.ToString(Convert.ToInt64(DEBSALDO.KONTO) * faktoren.Multiplikator_Personenkonten);


                    if (lines[9].Replace("\"", "").TrimStart().StartsWith("-"))
                        DEBSALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        DEBSALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").TrimStart(), us);

                    if (DEBSALDO.EbSaldo < 0)
                        DEBSALDO.EbHaben = DEBSALDO.EbSaldo * -1;
                    else
                        DEBSALDO.EbSoll = DEBSALDO.EbSaldo;


                    if (lines[10].Replace("\"", "").TrimStart().StartsWith("-"))
                        DEBSALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        DEBSALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").TrimStart(), us);

                    if (lines[11].Replace("\"", "").StartsWith("-"))
                        DEBSALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        DEBSALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").TrimStart(), us);

                    DEBSALDO.JahrBewegung = Math.Round(DEBSALDO.JvkzSoll - DEBSALDO.JvkZHaben, 2);

                    DEBSALDO.SaldoLetzterMonat(DEBSALDO.JvkzSoll, DEBSALDO.JvkZHaben, faktoren);

                    DEBSALDO.EndSaldo = Math.Round(DEBSALDO.EbSaldo + DEBSALDO.JvkzSoll - DEBSALDO.JvkZHaben, 2);

                    String Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(DEBSALDO.KONTO)) Beschriftung = Dict_Beschriftungen[DEBSALDO.KONTO];
                    DEBSALDO.BEZEICHNUNG = Beschriftung;

                    thirdPartyProvidersImport.ListeSaldenDebitoren.Add(DEBSALDO);

                    //Saldovortrag als Buchung
                    if (DEBSALDO.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung SVBU = new Buchung();
                        SVBU.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        SVBU.WjMonat = 1;
                        SVBU.KaldenderJahrMonat = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Month.ToString();
                        SVBU.KaldenderJahrJahr = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Year.ToString();
                        SVBU.MANDANT = faktoren.Mandant_Nummer_Neu;
                        SVBU.AltKonto = DEBSALDO.AltKonto;
                        SVBU.KONTO = DEBSALDO.KONTO;

                        bool skipKonten = false;
                        double TestNummer;
                        if (double.TryParse(SVBU.AltKonto, out TestNummer))
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(SVBU.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(DEBSALDO.AltKonto);
                        }

                        // This only suppresses the carry-forward booking, because the balance was
                        // already added above.
                        if (skipKonten)
                            continue;

                        SVBU.BELEGNR = "SV";
                        // Customer carry-forwards are posted against Neu_Skr_Sv_Deb.
                        SVBU.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        SVBU.BUCHUNGSSL = "7";
                        SVBU.BELEGDATUM = SVBU.BUCHUNGSDATUMTAG;
                        SVBU.BETRAG = DEBSALDO.EbSaldo;
                        SVBU.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(SVBU);
                    }
                }
                catch (Exception ex)
                {
                    if (DEBSALDO.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();

            // Unlike the ledger balances this sort has no try block, so a non-numeric KONTO throws
            // out of DatenEinlesen.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion


        #region Saldenlisten Kreditoren
        /// <summary>
        /// Mirrors Salden_Debitoren for supplier balances, using Praefix_Kreditor,
        /// ListeSaldenKreditoren and Neu_Skr_Sv_Kred.
        /// </summary>
        private void Salden_Kreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> inputLines = PrepareData(path, new string[] { ";" }, encoding);
            int jj = 0; Saldo KRESALDO = new Saldo();
            foreach (string[] lines in inputLines)
            {
                jj++;
                Sachkonto SK = new Sachkonto();
                KRESALDO = new Saldo();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    //********************Klasse Buchungsdaten mit Daten füllen********************
                    KRESALDO.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    KRESALDO.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    KRESALDO.MANDANT = faktoren.Mandant_Nummer_Neu;

                    KRESALDO.AltKonto = lines[8].Replace("\"", "").TrimStart();
                    //Präfix voranstellen
                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        // Praefix_Kreditor "7" and "0042" give "70042" before parsing.
                        KRESALDO.AltKonto = faktoren.Praefix_Kreditor + KRESALDO.AltKonto;
                    }

                    double number;
                    if (double.TryParse(KRESALDO.AltKonto, out number))
                    {
                        KRESALDO.AltKonto = number.ToString();
                    }

                    // Chart conversion and then the person-account multiplier, the same way
                    // KreditorenStamm numbers its accounts.
                    KRESALDO.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(KRESALDO.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    if (faktoren.Multiplikator_Personenkonten > 1)
                        KRESALDO.KONTO = Convert.ToString(Convert.ToInt64(KRESALDO.KONTO) * faktoren.Multiplikator_Personenkonten);


                    if (lines[9].Replace("\"", "").TrimStart().StartsWith("-"))
                        KRESALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        KRESALDO.EbSaldo = Convert.ToDouble(lines[9].Replace("\"", "").TrimStart(), us);

                    if (KRESALDO.EbSaldo < 0)
                        KRESALDO.EbHaben = KRESALDO.EbSaldo * -1;
                    else
                        KRESALDO.EbSoll = KRESALDO.EbSaldo;


                    if (lines[10].Replace("\"", "").TrimStart().StartsWith("-"))
                        KRESALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        KRESALDO.JvkzSoll = Convert.ToDouble(lines[10].Replace("\"", "").TrimStart(), us);

                    if (lines[11].Replace("\"", "").StartsWith("-"))
                        KRESALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").Replace("-", string.Empty).TrimStart(), us) * -1;
                    else
                        KRESALDO.JvkZHaben = Convert.ToDouble(lines[11].Replace("\"", "").TrimStart(), us);

                    KRESALDO.JahrBewegung = Math.Round(KRESALDO.JvkzSoll - KRESALDO.JvkZHaben, 2);

                    KRESALDO.SaldoLetzterMonat(KRESALDO.JvkzSoll, KRESALDO.JvkZHaben, faktoren);

                    KRESALDO.EndSaldo = Math.Round(KRESALDO.EbSaldo + KRESALDO.JvkzSoll - KRESALDO.JvkZHaben, 2);

                    String Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(KRESALDO.KONTO)) Beschriftung = Dict_Beschriftungen[KRESALDO.KONTO];
                    KRESALDO.BEZEICHNUNG = Beschriftung;

                    thirdPartyProvidersImport.ListeSaldenKreditoren.Add(KRESALDO);

                    //Saldovortrag als Buchung
                    if (KRESALDO.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung SVBU = new Buchung();
                        SVBU.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        SVBU.WjMonat = 1;
                        SVBU.KaldenderJahrMonat = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Month.ToString();
                        SVBU.KaldenderJahrJahr = DateTime.Parse(SVBU.BUCHUNGSDATUMTAG).Year.ToString();
                        SVBU.MANDANT = faktoren.Mandant_Nummer_Neu;
                        SVBU.AltKonto = KRESALDO.AltKonto;
                        SVBU.KONTO = KRESALDO.KONTO;

                        bool skipKonten = false;
                        double TestNummer;
                        if (double.TryParse(SVBU.AltKonto, out TestNummer))
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(SVBU.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonten = kontenrahmen_Alt.SkipKonto_Check(KRESALDO.AltKonto);
                        }

                        // A skipped account keeps its balance row but gets no carry-forward
                        // booking.
                        if (skipKonten)
                            continue;

                        SVBU.BELEGNR = "SV";
                        // Supplier carry-forwards are posted against Neu_Skr_Sv_Kred with voucher
                        // "SV" and key "7".
                        SVBU.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        SVBU.BUCHUNGSSL = "7";
                        SVBU.BELEGDATUM = SVBU.BUCHUNGSDATUMTAG;
                        SVBU.BETRAG = KRESALDO.EbSaldo;
                        SVBU.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(SVBU);
                    }
                }
                catch (Exception ex)
                {
                    if (KRESALDO.ErrorResult(ex, jj) == DialogResult.OK)
                    {

                    }
                    else
                        return;
                }
            }

            inputLines.Clear();

            // This sort is not wrapped either; a non-numeric KONTO ends the import with an
            // exception.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
        #endregion
    }
}
