/*
 * Recognises a Fibu.Net export set and reads it into the import objects. Fixed flags tell the
 * import dialog which areas it can offer, and CanConvert accepts a set by its file names.
 * MandantenstammAusWirtschaftsjahr builds one client master record from mandant.txt and
 * fibukonto.txt, including SKR key accounts and personal account lengths, then applies any saved
 * dtb_mandant2.csv parameters. DatenEinlesen finds the text files under faktoren.Path_Import and
 * calls DatenfelderErmitteln to build column maps from index.xml. Only if that succeeded does it
 * hand each file to its reader; the indexFehlerhaft field carries that outcome back, so
 * DatenfelderErmitteln must run before any reader.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class FibuNet : IThirdPartyProvider
    {
        //Aufbereitungsart
        public string Aufbereitungsart { get { return "BSL 4"; } }

        //Importieren automatisch
        public bool Automatically { get; set; }

        //Verwaltung Controlling
        public bool Controlling_Verwaltung { get { return false; } }

        #region Eigenschaften Importieren System
        //Ja - Verwaltung Steuerschlüssel
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        #endregion

        #region Eigenschaften Importieren Auswahl
        //Ja - Anlagenbuchhaltung - Enabled
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }
        //Ja - Anlagenbuchhaltung - Checked
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }

        //Ja - Buchungen - Enabled
        public bool chk_Buchungen_Enabled { get { return true; } }
        //Ja - Buchungen - Checked
        public bool chk_Buchungen_Checked { get { return true; } }

        //Ja - Debitoren - Enabled
        public bool chk_Debitoren_Enabled { get { return true; } }
        //Ja - Debitoren - Checked
        public bool chk_Debitoren_Checked { get { return true; } }

        //Ja - Finanzbuchhaltung - Enabled
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        //Ja - Finanzbuchhaltung - Checked
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        //Ja - Kreditoren - Enabled
        public bool chk_Kreditoren_Enabled { get { return true; } }
        //Ja - Kreditoren - Checked
        public bool chk_Kreditoren_Checked { get { return true; } }

        //Ja - Mandant - Enabled
        public bool chk_Mandant_Enabled { get { return false; } }
        //Ja - Mandant - Checked
        public bool chk_Mandant_Checked { get { return true; } }

        //Ja - OpListen - Enabled
        public bool chk_OpListen_Enabled { get { return false; } }
        //Ja - OpListen - Checked
        public bool chk_OpListen_Checked { get { return false; } }

        //Ja - Sachkonten - Enabled
        public bool chk_Sachkonten_Enabled { get { return true; } }
        //Ja - Sachkonten - Checked
        public bool chk_Sachkonten_Checked { get { return true; } }

        //Ja - SaldenListen - Enabled
        public bool chk_SaldenListen_Enabled { get { return true; } }
        //Ja - SaldenListen - Checked
        public bool chk_SaldenListen_Checked { get { return true; } }
        #endregion

        #region Eigenschaften Importieren Fibu
        //Ja - Dokumente aufbereiten 
        public bool Dokumente_Aufbereiten { get { return false; } }

        //Nein - Freie Felder
        public bool FreieFelder { get { return false; } }
        #endregion

        #region Eigenschaften SKR
        //Ja - skipKonten_Standard
        public bool skipKonten_Standard { get { return false; } }
        #endregion

        #region Zusätzliche Stammdaten
        //Ja - Präfix freischalten
        public bool Praefix_Freischalten { get { return false; } }

        //Ja - Präfix Value ersetzen
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        //Ja - Präfix Value voranstellen
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        //Ja - Präfix Value ersetzen
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        //Ja - Präfix Value voranstellen
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        //Ja - Präfix Value
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        //Ja - Präfix Value
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        #endregion

        #region oeffentliche Funktionen
        // Name des Aufrufs
        public string NameDerKlasse => ToString();

        // Identifikation des Fremdanbieters
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // These are the five name fragments a set must contain. Matching is by substring on
            // the lower-cased file name, so "alt_mandant.txt" also counts for mandant.txt, while
            // "sachkontovz.txt" does not contain "sachkonto.txt" and so only satisfies its own
            // fragment.
            const string strFibu_mandant = "mandant.txt";
            const string strFibu_journal = "fibujournal.txt";
            const string strFibu_stamm = "sachkonto.txt";
            const string strFibu_konto = "sachkontovz.txt";
            const string strFibu_index = "index.xml";

            // There is one flag per fragment. Each flag is only ever set to true, so the order of
            // the paths and repeated files do not change the result.
            var boFibu_mandant = false;
            var boFibu_journal = false;
            var boFibu_konto = false;
            var boFibu_stamm = false;
            var boFibu_index = false;

            // Only the file name part is compared, so the folder of each path plays no role.
            // Constructing a FileInfo does not require the file to exist.
            foreach (string filepath in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(filepath);

                //-Fibu--------------------------
                if (fi.Name.ToLower().Contains(strFibu_mandant))
                {
                    boFibu_mandant = true;
                }

                if (fi.Name.ToLower().Contains(strFibu_journal))
                {
                    boFibu_journal = true;
                }

                // The sachkonto.txt fragment sets boFibu_konto and sachkontovz.txt sets
                // boFibu_stamm. Since the return value ANDs all five flags, this pairing has no
                // effect on the outcome.
                if (fi.Name.ToLower().Contains(strFibu_stamm))
                {
                    boFibu_konto = true;
                }

                if (fi.Name.ToLower().Contains(strFibu_konto))
                {
                    boFibu_stamm = true;
                }

                if (fi.Name.ToLower().Contains(strFibu_index))
                {
                    boFibu_index = true;
                }
            }

            // This is true only when every fragment was seen at least once, and an empty input
            // yields false. For example, mandant.txt, fibujournal.txt, sachkonto.txt and
            // sachkontovz.txt without an index.xml give false.
            return boFibu_mandant && boFibu_journal && boFibu_stamm && boFibu_konto && boFibu_index;
        }

        /// <summary>
        /// Lists the provider names this class answers to; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>
            {
                "Fibu.Net"
            };
        }

        /// <summary>
        /// Returns true only when ProviderName equals a list entry exactly, including case and the
        /// dot. "Fibu.Net" matches, while "fibu.net" or "FibuNet" do not, and a null name never
        /// matches.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            List<string> controlsList = EmbeddedProvider();
            foreach (string name in controlsList)
            {
                if (name == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Befüllen der Klasse Mandantenstamm (Fibu.Net)
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <param name="PathZeitraum"></param>
        /// <param name="ErkennungArt"></param>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            #region Objekte
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstammen = new List<Mandantenstamm>();
            FileInfo fileInfo;
            // A single Mandantenstamm is filled in place by every step below. Each return adds
            // exactly this one object, so every return path yields a list with one entry.
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            #endregion

            // Fremdanbieter Check
            if (ErkennungArt == "manuell")
            {
                // In manual mode the chosen path is checked against the provider, and the branch
                // below is chosen by mandantenstamm.Result after this call.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            } else {
                // Any ErkennungArt other than "manuell", compared case-sensitively, skips the
                // check and treats the set as recognised.
                mandantenstamm.Result = true;
            }

            #region gefundene TORDEREL-Struktur (fibukonto.txt) analysieren, um Mehrmandantenfähigkeit und vorhandene Jahre festzustellen
            // If the check failed and ErrorResult reports "OK", a record with an empty client
            // number is returned at once. With any other ErrorResult the code falls through to the
            // saved-parameter step at the end and returns the record as it stands.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammen.Add(mandantenstamm);
                    return mandantenstammen;
                }
            }
            else
            {
                List<string> allAvailableFiles = new List<string>();

                // More than one fibukonto.txt below PathZeitraum means several data sets in the
                // chosen folder. That case is rejected before any file is read.
                allAvailableFiles = Directory.EnumerateFiles(PathZeitraum, 
                    "fibukonto.txt", 
                    System.IO.SearchOption.AllDirectories).ToList();

                if (allAvailableFiles.Count > 1)
                {
                    // The file count and the last dot-separated segment of NameDerKlasse go into
                    // the error handling, and the returned string is discarded. Result is then
                    // forced to false, so the caller sees a failed detection with an empty client
                    // number.
                    mandantenstamm.Error_AnzahlJahre_Result(allAvailableFiles.Count, NameDerKlasse.Split('.').Last()).ToString();
                    allAvailableFiles.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammen.Add(mandantenstamm);
                    return mandantenstammen;
                }
                #endregion
                #region mandant.txt : befüllt Objekt Mandantenstamm
                List<string> sMandanten = new List<string>();
                List<string> foundmandantFile = new List<string>();


                try
                {
                    // Every mandant.txt below PathZeitraum is read, and every line overwrites the
                    // same record. The last line that parses completely, from the last file
                    // enumerated, therefore decides the client data. A line that throws midway
                    // still leaves behind the fields it assigned before the failure.
                    foundmandantFile = Directory.EnumerateFiles(PathZeitraum, 
                        "mandant.txt", 
                        System.IO.SearchOption.AllDirectories).ToList();
                    for (int i = 0; i < foundmandantFile.Count; i++)
                    {
                        fileInfo = new FileInfo(foundmandantFile[i]);
                        sMandanten = File.ReadAllLines(fileInfo.FullName, encoding).ToList();

                        for (int mandantIndex = 0; mandantIndex < sMandanten.Count; mandantIndex++)
                        {
                            // Fields are split on semicolons and quotes are then removed. Split
                            // does not honour quoting, so a semicolon inside a quoted value shifts
                            // every later column by one.
                            string[] splitStield = sMandanten[mandantIndex].Split(';');
                            try
                            {
                                // Columns 0 and 2 to 13 map one-to-one onto the record fields
                                // below; columns 1 and 15 are not read. A line with too few
                                // columns throws here, and the catch skips just that line.
                                mandantenstamm.Mandantennummer = splitStield[0].Replace("\"", "");
                                mandantenstamm.Kurzbezeichnung = splitStield[2].Replace("\"", "");
                                mandantenstamm.Name1 = splitStield[3].Replace("\"", "");
                                mandantenstamm.Name2 = splitStield[4].Replace("\"", "");
                                mandantenstamm.Name3 = splitStield[5].Replace("\"", "");
                                mandantenstamm.Strasse = splitStield[6].Replace("\"", "");
                                mandantenstamm.EuLand = splitStield[7].Replace("\"", "");
                                mandantenstamm.Plz = splitStield[8].Replace("\"", "");
                                mandantenstamm.Ort = splitStield[9].Replace("\"", "");
                                mandantenstamm.Telefon1 = splitStield[10].Replace("\"", "");
                                mandantenstamm.UstID = splitStield[11].Replace("\"", "");
                                mandantenstamm.Hauswaehrung = splitStield[12].Replace("\"", "");
                                mandantenstamm.SteuerNummer = splitStield[13].Replace("\"", "");

                                // Only the substrings "monatlich" and "quartal" are recognised,
                                // case-sensitively. For any other text VersteuerungsZeitraum keeps
                                // the value it had before, possibly from an earlier line.
                                string versteuerungsTest = splitStield[14].Replace("\"", "");
                                if (versteuerungsTest.Contains("monatlich"))
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "monatlich";
                                }
                                else if (versteuerungsTest.Contains("quartal"))
                                {
                                    mandantenstamm.VersteuerungsZeitraum = "quartal";
                                }

                                // The begin date is cut by position: characters 0-1 give the day,
                                // 3-4 the month and 6-9 the year. The separators at positions 2
                                // and 5 are ignored. A value shorter than ten characters makes
                                // Substring throw, and the line is skipped.
                                mandantenstamm.WjBeginn = splitStield[16].Replace("\"", "");
                                mandantenstamm.WjBeginnTag = mandantenstamm.WjBeginn.Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = mandantenstamm.WjBeginn.Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = mandantenstamm.WjBeginn.Substring(6, 4);

                                // The fiscal year is identified by the year in which it begins.
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                // The end date is cut at the same positions as the begin date,
                                // with the same ten-character minimum.
                                mandantenstamm.WjEnde = splitStield[17].Replace("\"", "");
                                mandantenstamm.WjEndeTag = mandantenstamm.WjEnde.Substring(0, 2);
                                mandantenstamm.WjEndeMonat = mandantenstamm.WjEnde.Substring(3, 2);
                                mandantenstamm.WjEndeJahr = mandantenstamm.WjEnde.Substring(6, 4);

                                // The folder holding the mandant.txt currently being read becomes
                                // the source path of the original books.
                                mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                                // Provider is the last dot-separated segment of NameDerKlasse.
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();

                            }
                            catch (Exception) { continue; }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors outside the per-line try, such as an unreadable file or folder, are
                    // shown to the user. The record is then replaced by a new instance, dropping
                    // all values read so far, and detection continues with that instance.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    mandantenstamm = new Mandantenstamm();
                }
                #endregion
                #region Längenerkennung

                // This reads the account master to find the SKR key accounts and the personal
                // account lengths. Any exception in this whole region lands in one catch, which
                // fails the detection.
                try
                {
                    List<string> fibukontoFile = new List<string>();
                    List<string> stammdateien = new List<string>();
                    List<int> laengendatenfelder = new List<int>();
                    List<int> laenge_kreditoren = new List<int>();
                    List<int> laenge_debitoren = new List<int>();
                    fibukontoFile = Directory.EnumerateFiles(PathZeitraum, 
                        "fibukonto.txt", 
                        System.IO.SearchOption.AllDirectories).ToList();

                    // With no fibukonto.txt the SKR search and length scan are skipped, but
                    // Personen_Laengen below still runs with empty lists.
                    if (fibukontoFile.Count > 0)
                    {
                        // In fibukonto.txt, column 0 holds the account number, column 1 the
                        // account type and column 2 the description. A line with fewer than three
                        // columns makes ElementAt throw once a loop reaches it, which ends in the
                        // outer catch.
                        int sachkontoIndex = 2, sachkontonummerIndex = 0;
                        string sachkontoBank = string.Empty, sachkontoForderungAusLieferUndLeistung = string.Empty, sachkontoGeldtransit = string.Empty, sachkontoKasse = string.Empty, sachkontoNurEdv = string.Empty, sachkontoSaldenvortrag = string.Empty, sachkontoVerbindlichkeiten = string.Empty;
                        // Only the first fibukonto.txt is read; more than one was already rejected
                        // above.
                        stammdateien = File.ReadAllLines(fibukontoFile[0], encoding).ToList();
                        // Each of the seven searches takes the first account of type "sachkonto"
                        // whose description, lower-cased and without quotes, starts with its own
                        // prefix. If no account matches, its string stays empty. Because
                        // StartsWith is used, "kassenbuch" would also count for "kasse".
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                sachkontoBank = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                // Parsing as Int64 drops leading zeros, so "0001200" becomes
                                // "1200". A non-numeric number throws and, through the outer
                                // catch, fails the detection.
                                sachkontoBank = Convert.ToString(Convert.ToInt64(sachkontoBank));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // The prefix "forderungen aus" selects the receivables account, with
                            // the same leading-zero normalisation as the bank account.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                sachkontoForderungAusLieferUndLeistung = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoForderungAusLieferUndLeistung = Convert.ToString(Convert.ToInt64(sachkontoForderungAusLieferUndLeistung));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // The first sachkonto whose description starts with "geldtransit" is
                            // taken.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                sachkontoGeldtransit = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoGeldtransit = Convert.ToString(Convert.ToInt64(sachkontoGeldtransit));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // The first sachkonto whose description starts with "kasse" is taken.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                sachkontoKasse = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoKasse = Convert.ToString(Convert.ToInt64(sachkontoKasse));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // The first sachkonto whose description starts with "edv" is taken.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                sachkontoNurEdv = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoNurEdv = Convert.ToString(Convert.ToInt64(sachkontoNurEdv));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // This prefix contains a comma, a space and an ä. It matches only when
                            // the file's text was decoded so that the ä comes through unchanged.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                sachkontoSaldenvortrag = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoSaldenvortrag = Convert.ToString(Convert.ToInt64(sachkontoSaldenvortrag));
                                break;
                            }
                        }
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            // The prefix "verbindlichkeiten aus" selects the payables account.
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("sachkonto") && stammdateien[i].Split(';').ElementAt(sachkontoIndex).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                sachkontoVerbindlichkeiten = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                sachkontoVerbindlichkeiten = Convert.ToString(Convert.ToInt64(sachkontoVerbindlichkeiten));
                                break;
                            }
                        }
                        // The seven numbers, empty where nothing matched, are handed to
                        // SkrParameter together with the record itself as the first argument.
                        mandantenstamm.SkrParameter(mandantenstamm, 
                            sachkontoBank, 
                            sachkontoForderungAusLieferUndLeistung, 
                            sachkontoGeldtransit, 
                            sachkontoKasse, 
                            sachkontoNurEdv, 
                            sachkontoSaldenvortrag, 
                            sachkontoVerbindlichkeiten);

                        #region Längenerkennung Personenkonto
                        // Every debitor or kreditor row adds the length of its account number to
                        // its own list and to the combined list. Rows of other types add nothing.
                        // The type must equal "debitor" or "kreditor" after lower-casing, so
                        // "Debitoren" does not count.
                        for (int i = 0; i < stammdateien.Count; i++)
                        {
                            if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("debitor"))
                            {
                                string key = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                double number;
                                // A number that parses is rewritten through double, which drops
                                // leading zeros: "010025" becomes "10025", length 5. A value that
                                // does not parse, such as "D100", keeps its raw length of 4.
                                if (Double.TryParse(key, out number))
                                {
                                    key = number.ToString();
                                }
                                laengendatenfelder.Add(key.Length);
                                laenge_debitoren.Add(key.Length);
                            }
                            else if (stammdateien[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("kreditor"))
                            {
                                string key = stammdateien[i].Split(';').ElementAt(sachkontonummerIndex).Replace("\"", string.Empty);
                                double number;
                                if (Double.TryParse(key, out number))
                                {
                                    key = number.ToString();
                                }
                                laengendatenfelder.Add(key.Length);
                                laenge_kreditoren.Add(key.Length);
                            }
                        }
                        #endregion
                    }
                    // Personen_Laengen derives the personal account lengths from the three lists
                    // and can set Result. If Result is false, detection ends with an empty client
                    // number.
                    mandantenstamm.Personen_Laengen(mandantenstamm, laenge_debitoren, laenge_kreditoren, laengendatenfelder);
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        mandantenstammen.Add(mandantenstamm);
                        return mandantenstammen;
                    }
                    else
                    {
                        // A non-empty LaengePersonenkonten marks the length as "ermittelt". An
                        // empty one leaves Art_Laenge_Personenkonten unchanged.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                        {
                            mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                        }
                    }
                    laengendatenfelder.Clear();
                    laenge_kreditoren.Clear();
                    laenge_debitoren.Clear();
                    fibukontoFile.Clear();
                    stammdateien.Clear();
                }
                catch (Exception)
                {
                    // Any exception here, including a non-numeric number on one of the seven SKR
                    // accounts or a line with too few columns, fails the detection with an empty
                    // client number.
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammen.Add(mandantenstamm);
                    return mandantenstammen;
                }
                #endregion
            }

            #region gespeicherte Parameter aus Kontenrahmen & SKR anwenden
            List<string> listMandantenstammGespeichert = new List<string>();
            // Saved parameters from a dtb_mandant2.csv anywhere below PathZeitraum are applied
            // last, after all values from the export files. This step also runs when the manual
            // check failed and ErrorResult was not "OK".
            listMandantenstammGespeichert = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (listMandantenstammGespeichert.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listMandantenstammGespeichert);
            }

            #endregion

            mandantenstammen.Add(mandantenstamm);
            return mandantenstammen;
        }

        #endregion

        #region Daten aufbereiten
        /// <summary>
        /// Resets the reconciliation dictionary, finds the export files by name and builds the
        /// column maps from index.xml. It then runs the readers in a fixed order: parameters,
        /// master data, bookings, balance lists, fixed assets. Nothing is parsed when the index
        /// could not be used.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region Summe aller Werte der Saldenliste SK, D, K
            // A fresh dictionary on each run keeps sums from an earlier import out of the balance
            // reconciliation.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            #endregion

            #region TORDEREL-Dateien anhand Datei-Name-Konstanten auffinden - FastFile pro Import-Tabelle
            FileInfo fileInfo;
            string importVonProgramm = string.Empty;
            string dateinameDebitorenStamm = string.Empty;
            string dateinameKreditorenStamm = string.Empty;
            string dateinameSachkontenStamm = string.Empty;
            string dateinameJournal = string.Empty;
            string dateinameSaldenliste_SachkontenStamm = string.Empty;
            string dateinameSaldenliste_DebitorenStamm = string.Empty;
            string dateinameSaldenliste_KreditorenStamm = string.Empty;
            string dateinameAnwendungsstamm = string.Empty;

            // All .txt files below Path_Import are scanned, and if a name occurs in several
            // folders the last one enumerated wins. fibukonto.txt needs an exact name, the others
            // only a substring. "debitor.txt" is not contained in "debitorvz.txt", so the balance
            // lists reach their own branches.
            foreach (string filepath in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(filepath);
                string file_to_lower = fileInfo.Name.ToLower();

                if (file_to_lower.Equals("fibukonto.txt"))
                {
                    // A deselected area leaves its path empty, and the matching reader below is
                    // then skipped.
                    if (faktoren.Chk_Sachkonten)
                    {
                        dateinameSachkontenStamm = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("debitor.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        dateinameDebitorenStamm = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("kreditor.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        dateinameKreditorenStamm = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("fibujournal.txt"))
                {
                    // The journal path is kept for Verdichtungskonten whatever Chk_Buchungen says;
                    // only the booking import depends on that flag.
                    importVonProgramm = fileInfo.FullName;
                    if (faktoren.Chk_Buchungen)
                    {
                        dateinameJournal = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("sachkontovz.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        dateinameSaldenliste_SachkontenStamm = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("debitorvz.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        dateinameSaldenliste_DebitorenStamm = fileInfo.FullName;
                    }
                }
                else if (file_to_lower.Contains("kreditorvz.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        dateinameSaldenliste_KreditorenStamm = fileInfo.FullName;
                    }
                }

                else if (file_to_lower.Contains("inventar.txt"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        dateinameAnwendungsstamm = fileInfo.FullName;
                    }
                }
            }
            #endregion

            // This must run before any reader, since it creates the column dictionaries they look
            // up. It also sets indexFehlerhaft, which ends the import right here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (indexFehlerhaft)
            {
                return;
            }

            #region TORDEREL-Dateien - Parameter 
            if (!string.IsNullOrEmpty(importVonProgramm))
            {
                // Verdichtungskonten receives the journal path and kontenrahmen_Alt before any
                // master data reader runs. It is skipped only when no fibujournal.txt was found at
                // all.
                Verdichtungskonten(importVonProgramm, faktoren, kontenrahmen_Alt);
            }
            #endregion

            #region TORDEREL-Dateien - Sachkonten
            if (!string.IsNullOrEmpty(dateinameSachkontenStamm))
            {
                StammSachkonten(dateinameSachkontenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region TORDEREL-Dateien - Debitoren
            if (!string.IsNullOrEmpty(dateinameDebitorenStamm))
            {
                StammDebitoren(dateinameDebitorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region TORDEREL-Dateien - Kreditoren
            if (!string.IsNullOrEmpty(dateinameKreditorenStamm))
            {
                StammKreditoren(dateinameKreditorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region TORDEREL-Dateien - Journal
            // Aufbereitung_Buchungssatz 0 builds bookings from the journal, and 1 builds them from
            // the three balance lists. Any other value imports no bookings.
            if (faktoren.Aufbereitung_Buchungssatz == 0) // aus Buchungen
            {
                if (!string.IsNullOrEmpty(dateinameJournal))
                {
                    Buchungen(dateinameJournal, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1) // aus Saldenlisten 
            {
                if (!string.IsNullOrEmpty(dateinameSaldenliste_SachkontenStamm))
                {
                    Buchungen_SaldenlisteSachkonten(dateinameSaldenliste_SachkontenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(dateinameSaldenliste_DebitorenStamm))
                {
                    Buchungen_SaldenlisteDebitoren(dateinameSaldenliste_DebitorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(dateinameSaldenliste_KreditorenStamm))
                {
                    Buchungen_SaldenlisteKreditoren(dateinameSaldenliste_KreditorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            #endregion
            #region TORDEREL-Dateien - Saldenliste
            // The balance lists are read whatever the booking mode. A missing account balance list
            // only raises an error message; this also happens when Chk_Saldenlisten is off, since
            // the path then stays empty. The debtor and creditor lists are read when present.
            if (!string.IsNullOrEmpty(dateinameSaldenliste_SachkontenStamm))
            {
                SaldenlisteSachkonten(dateinameSaldenliste_SachkontenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            if (!string.IsNullOrEmpty(dateinameSaldenliste_DebitorenStamm))
            {
                SaldenlisteDebitoren(dateinameSaldenliste_DebitorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(dateinameSaldenliste_KreditorenStamm))
            {
                SaldenlisteKreditoren(dateinameSaldenliste_KreditorenStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #region TORDEREL-Dateien - Anlagenbuchhaltung
            if (!string.IsNullOrEmpty(dateinameAnwendungsstamm))
            {
                List<string> anlagenbuchhaltungSourcefile = new List<string>();
                // inventar.txt is read once, and the same line list goes to all five asset
                // readers. They run in this order: master data, depreciation, additions,
                // disposals, totals.
                anlagenbuchhaltungSourcefile = File.ReadAllLines(dateinameAnwendungsstamm, encoding).ToList();
                AnlagenbuchhaltungStamm(anlagenbuchhaltungSourcefile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(anlagenbuchhaltungSourcefile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungZugang(anlagenbuchhaltungSourcefile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAbgang(anlagenbuchhaltungSourcefile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(anlagenbuchhaltungSourcefile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                anlagenbuchhaltungSourcefile.Clear();
            }
            #endregion
        }
        #endregion

        #region fibu einlesen
        // Set when index.xml is missing or cannot be read; DatenEinlesen then stops before reading any file.
        private bool indexFehlerhaft;

        /// <summary>
        /// Builds a map from column name to position for each of the seven export tables, using the
        /// table layouts in index.xml, so the readers can look up fields by name. All seven maps
        /// are replaced on every call, so nothing from an earlier run remains.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The flag is reset first, so a run that follows a failed one can proceed.
            indexFehlerhaft = false;
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int>();

            string indexXml = "index.xml";
            List<string> foundImportfile = new List<string>();
            // index.xml is looked up only in the folder of the first fibujournal.txt found.
            // Without any journal file, the maps stay empty and indexFehlerhaft stays false, so
            // DatenEinlesen continues.
            foundImportfile = Directory.EnumerateFiles(faktoren.Path_Import, "fibujournal.txt", System.IO.SearchOption.AllDirectories).ToList();
            if (foundImportfile.Count > 0)
            {
                // A DirectoryInfo built on the file path is used only for its Parent, which is the
                // folder containing the journal.
                DirectoryInfo directoryInfo = new DirectoryInfo(foundImportfile.First());
                directoryInfo = directoryInfo.Parent;

                if (File.Exists(Path.Combine(directoryInfo.FullName, indexXml)))
                {
                    XmlDocument xmlDatei = new XmlDocument();
                    try
                    {
                        xmlDatei.Load(Path.Combine(directoryInfo.FullName, indexXml));

                        // Every Table element below a Media element is inspected, and its URL text
                        // decides which map it fills. A Table without a URL element gives null
                        // from SelectSingleNode, so reading InnerText throws into the outer catch
                        // and the index counts as faulty.
                        foreach (XmlNode node in xmlDatei.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibukonto.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Positions count only children that have a Name element; a
                                    // child without one is skipped without advancing i. For
                                    // example, children A, an unnamed one, then B map to A=0 and
                                    // B=1.
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        // A column name repeated within a table makes Add throw.
                                        // The catch below then keeps the columns mapped so far and
                                        // moves on to the next Table. A missing VariableLength
                                        // element ends up in the same catch.
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The debtor master table is mapped the same way. Its substring does
                            // not occur in "debitorvz.txt", so the debtor balance list is not
                            // mixed in.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debitor.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kreditor.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The journal table layout fills Dict_Buchungen, which the booking
                            // reader uses.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibujournal.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The three tables ending in vz.txt fill the balance list maps, each
                            // with the same skip and duplicate rules.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkontovz.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debitorvz.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kreditorvz.txt"))
                            {
                                var variableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode nodeDatensatz in variableLength.ChildNodes)
                                    {
                                        var datenfeld_ = new Datenfeld();//datenfeld als class
                                        try { datenfeld_.Feld = nodeDatensatz.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(datenfeld_.Feld, i);
                                        i++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A load or parse error is reported, and DatenEinlesen stops the
                        // conversion.
                        indexFehlerhaft = true;
                        // The exception text comes first, followed by the notice that the
                        // conversion is being cancelled and a request for a complete export.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine +
                                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    // Without index.xml all column maps stay empty. The user is informed, and the
                    // import stops.
                    indexFehlerhaft = true;
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                foundImportfile.Clear();
            }
        }
        #endregion
    }
}
