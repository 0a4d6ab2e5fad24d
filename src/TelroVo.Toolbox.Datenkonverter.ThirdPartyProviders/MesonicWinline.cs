/*
 * Reads an accounting export made of semicolon-separated text files and their index.xml
 * descriptions, and turns it into the converter's client master record and import lists.
 * CanConvert recognises the export by five marker file names, and MandantenstammAusWirtschaftsjahr
 * builds the client record from the master file and the chart of accounts. DatenEinlesen runs the
 * import in a fixed order: it finds the files, has DatenfelderErmitteln rebuild the
 * column-name-to-position dictionaries, and then calls the readers, which look up every field
 * there. The asset readers share the private dictionaries DictAnlStamm and DictAnlExist, so
 * AnlagenbuchhaltungStamm must run before the other asset readers. All files use the encoding
 * property, amounts use en-US number rules, and row errors raise dialogs that skip the row or stop
 * that reader.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.IO;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.Globalization;
using System.Security.Permissions;
using System.Collections;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for one embedded provider. Besides the constant capability
    /// flags, an instance keeps state between calls: the three asset dictionaries and the encoding
    /// property. DatenEinlesen and its readers rebuild the dictionaries on every run, so values
    /// from a previous import are not reused. The readers append to the lists of the
    /// ThirdPartyProvidersImport passed in and never clear them, so the caller decides whether a
    /// second run starts from empty lists.
    /// </summary>
    class MesonicWinline : IThirdPartyProvider
    {
        /// <summary>
        /// Maps each column name of the anlagenstammblatt table, as listed in the index.xml found
        /// in an anbu folder, to its zero-based field position. DatenfelderErmitteln fills it and
        /// every asset reader reads it through TryGetValue. A column that the index does not name
        /// is never read: its field stays at the default, and a missing FIBU-Konto makes the reader
        /// skip the row.
        /// </summary>
        private Dictionary<string, int> DictAnlStamm { get; set; }
        /// <summary>
        /// Column positions of the anlagenspiegel table, filled the same way as DictAnlStamm. The
        /// asset readers themselves read the Spiegel lines at fixed column indexes, so changing
        /// this dictionary does not change which Spiegel columns they use.
        /// </summary>
        private Dictionary<string, int> DictAnlSpiegel { get; set; }
        /// <summary>
        /// Set of normalised inventory numbers found in column 2 of the Spiegel file; the stored
        /// value is always 0 and only the key matters. AnlagenbuchhaltungStamm creates it anew, and
        /// the other asset readers only test membership, so an asset missing from the Spiegel is
        /// skipped by every reader. Calling a reader that tests it before the dictionary exists
        /// throws, and the error goes to that reader's row dialog.
        /// </summary>
        private Dictionary<string, int> DictAnlExist { get; set; }




        #region IThirdPartyProvider properties
        /// <summary>
        /// Has no setter, so the preparation mode cannot be changed from outside this class.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto"; //nicht über designer steuerbar                                                               
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Capability flags are answered with constants. Cost accounting and tax-key handling are
        /// reported as not supported, while free fields and skipping standard accounts are reported
        /// as supported.
        /// </summary>
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// Each chk_ pair returns constants. Mandant reports checked but not enabled, OpListen and
        /// SaldenListen report neither checked nor enabled, and every other data area reports both.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => true;
        public bool chk_Anlagenbuchhaltung_Checked => true;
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
        /// All prefix options report off, and both prefix values report 0.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// Returns object.ToString, which gives the full type name because this class does not
        /// override it. Callers cut the result at the last dot, so the provider name they use
        /// becomes MesonicWinline.
        /// </summary>
        public string NameDerKlasse => ToString();
        #endregion

        #region IThirdPartyProvider Methods
        /// <summary>
        /// Accepts an export only if all five marker names appear among the given paths. Each test
        /// is a substring check on the lower-cased file name alone, not on the folder:
        /// Export_Journal.TXT counts as journal.txt, and a file may set several flags. Extra files
        /// are ignored, and an empty sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            const string keyString_Mandantenstamm = "mandantenstamm.txt";
            const string keyString_Unternehmensstamm = "unternehmensstamm.txt";
            const string keyString_Journal = "journal.txt";
            const string keyString_Saldenliste = "saldenliste.txt";
            const string keyString_Index = "index.xml";

            bool IsFound_Mandantenstamm = false;
            bool IsFound_Unternehmensstamm = false;
            bool IsFound_Journal = false;
            bool IsFound_Saldenliste = false;
            bool IsFound_IndexXML = false;

            foreach (string existfile in FremdanbieterInfos)
            {
                // FileInfo only splits the path into parts here; a listed file that does not exist
                // still counts.
                FileInfo fileInfo = new FileInfo(existfile);

                if (fileInfo.Name.ToLower().Contains(keyString_Mandantenstamm))
                {
                    IsFound_Mandantenstamm = true;
                }

                if (fileInfo.Name.ToLower().Contains(keyString_Unternehmensstamm))
                {
                    IsFound_Unternehmensstamm = true;
                }

                if (fileInfo.Name.ToLower().Contains(keyString_Journal))
                {
                    IsFound_Journal = true;
                }

                if (fileInfo.Name.ToLower().Contains(keyString_Saldenliste))
                {
                    IsFound_Saldenliste = true;
                }

                if (fileInfo.Name.ToLower().Contains(keyString_Index))
                {
                    IsFound_IndexXML = true;
                }
            }

            // The check is all-or-nothing: four of five marker files still make the provider
            // decline the export.
            return IsFound_Mandantenstamm && IsFound_Unternehmensstamm && IsFound_Journal && IsFound_Saldenliste && IsFound_IndexXML ? true : false;
        }

        /// <summary>
        /// eingebettete Fremdanbieter
        /// </summary>
        /// <returns></returns>
        public List<string> EmbeddedProvider()
        {
            // A fresh list is built on each call and holds the one provider name that SetControls
            // compares against.
            return new List<string>() { "Mesonic Winline" };
        }

        /// <summary>
        /// den Providername der entsprechenden Auswahl zuweisen
        /// </summary>
        /// <param name="ProviderName">Auswahlname im Combobox</param>
        /// <returns>true : vordefinierten Fremdanbieter verwenden</returns>
        public bool SetControls(string ProviderName)
        {
            // Returns true only when ProviderName equals an entry of EmbeddedProvider exactly. The
            // string comparison is ordinal and case-sensitive, so a combobox text that differs
            // only in letter case or has a trailing space returns false.
            bool result = false;

            foreach (string Embedded in EmbeddedProvider())
            {
                if (Embedded == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Liste der Zeiträume ermitteln
        /// </summary>
        /// <param name="PathZeitraum">Auswahl des Zeitraumordner im Selektiv_Potable</param>
        /// <param name="ErkennungArt">Anzeige der Details im Selektiv_Potable</param>
        /// <param name="faktoren">aktuellen Daten im Selektiv_Potable</param>
        /// <returns>Liste_Mandantenstamme</returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds one Mandantenstamm and always returns it in a one-element list. Failure is
            // shown by Result false and an empty Mandantennummer, not by an empty list, so callers
            // must check these fields. In manual mode Analyse.FremdanbieterCheckManuell decides
            // Result. In automatic mode Result is set to true without any check, and only the
            // structure and contents of the files decide what gets filled in.
            Analyse analyse = new Analyse();
            var Liste_Mandantenstamme = new List<Mandantenstamm>();
            Mandantenstamm neuemandantenstamm = new Mandantenstamm();

            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, neuemandantenstamm);
            }
            else //automatisch
            {
                neuemandantenstamm.Result = true;
            }

            if (neuemandantenstamm.Result) //hat geklappt
            {
                #region Jahr
                List<string> Liste_Saldenliste = new List<string>();
                // Finds files named saldenliste.txt anywhere below the folder; Windows file search
                // ignores letter case. No match is allowed and processing goes on. Two or more
                // matches are reported through Error_AnzahlJahre_Result with their count, and the
                // method returns at once with Result false, so no fiscal-year data is read.
                Liste_Saldenliste = Directory.EnumerateFiles(PathZeitraum, "saldenliste.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (Liste_Saldenliste.Count > 1)
                {
                    // The second argument is the class name after its last dot, here
                    // MesonicWinline.
                    neuemandantenstamm.Error_AnzahlJahre_Result(Liste_Saldenliste.Count, this.NameDerKlasse.Split('.').Last());
                    Liste_Saldenliste.Clear();
                    neuemandantenstamm.Mandantennummer = string.Empty;
                    neuemandantenstamm.Result = false;
                    Liste_Mandantenstamme.Add(neuemandantenstamm);

                    return Liste_Mandantenstamme;
                }
                else
                {
                    try
                    {
                        List<string> Liste_Mandantenstamm = new List<string>();
                        List<string> Liste_Content_Mandantenstamm = new List<string>();
                        // Only the first file whose name ends in mandantenstamm.txt is read;
                        // enumeration order decides which one that is. With no such file, names,
                        // fiscal-year dates and tax number stay unset, but the method still goes
                        // on to the account-length part and returns the record.
                        Liste_Mandantenstamm = Directory.EnumerateFiles(PathZeitraum, "*mandantenstamm.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (Liste_Mandantenstamm.Count > 0)
                        {
                            FileInfo fileInfo_OriginalFibu = new FileInfo(Liste_Mandantenstamm[0]);

                            // Skip(1) drops the header, and only the first data row is parsed. A
                            // file with just a header makes both parse attempts throw on the
                            // missing row. The outer catch then leaves every field unset and lets
                            // the method continue.
                            Liste_Content_Mandantenstamm = File.ReadLines(Liste_Mandantenstamm[0], encoding).Skip(1).ToList();
                            string[] Values_Mandantenstamm;
                            // The row is parsed with quote handling first. If TextFieldParser
                            // throws, for example on an unbalanced quote, the same text is parsed
                            // again with quotes treated as ordinary characters. The quotes left in
                            // a field are stripped when the values are assigned below.
                            try
                            {
                                StringReader strmandantenstamm = new StringReader(Liste_Content_Mandantenstamm[0]);
                                TextFieldParser parsmandantenstamm = new TextFieldParser(strmandantenstamm)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };
                                Values_Mandantenstamm = parsmandantenstamm.ReadFields();
                                parsmandantenstamm.Dispose();
                                strmandantenstamm.Dispose();
                                strmandantenstamm = null;
                            }
                            catch (Exception)
                            {
                                StringReader strmandantenstamm = new StringReader(Liste_Content_Mandantenstamm[0]);
                                TextFieldParser parsmandantenstamm = new TextFieldParser(strmandantenstamm)
                                {
                                    Delimiters = new string[] { ";" },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };
                                Values_Mandantenstamm = parsmandantenstamm.ReadFields();
                                parsmandantenstamm.Dispose();
                                strmandantenstamm.Dispose();
                                strmandantenstamm = null;
                            }
                            // Field positions in this file are fixed: 0 and 1 are the two names, 3
                            // and 4 the begin month and year, 5 and 6 the end month and year, and
                            // 8 the tax number. Fields 2 and 7 are not read. A row with fewer than
                            // nine fields throws, and the rest of this block is abandoned.
                            neuemandantenstamm.Name1 = Values_Mandantenstamm[0].Replace("\"", string.Empty);
                            neuemandantenstamm.Name2 = Values_Mandantenstamm[1].Replace("\"", string.Empty);
                            // Kurzbezeichnung joins both names with one space, so an empty second
                            // name leaves a trailing space.
                            neuemandantenstamm.Kurzbezeichnung = neuemandantenstamm.Name1 + " " + neuemandantenstamm.Name2;
                            // The begin day is always 01 and the end day is derived, because the
                            // file gives only month and year. End month 04 yields 30, and month 02
                            // yields 28 or 29 depending on the year. A month or year that is not
                            // numeric, or a month outside 1 to 12, throws and ends this block
                            // early.
                            neuemandantenstamm.WjBeginnTag = "01";
                            neuemandantenstamm.WjBeginnMonat = Values_Mandantenstamm[3].Replace("\"", string.Empty);
                            neuemandantenstamm.WjBeginnJahr = Values_Mandantenstamm[4].Replace("\"", string.Empty);
                            neuemandantenstamm.Jahr = neuemandantenstamm.WjBeginnJahr;
                            // Dates are built as day.month.year text from the raw field values, so
                            // a month written as 1 stays 1 and is not padded to 01.
                            neuemandantenstamm.WjBeginn = neuemandantenstamm.WjBeginnTag + "." + neuemandantenstamm.WjBeginnMonat + "." + neuemandantenstamm.WjBeginnJahr;
                            neuemandantenstamm.WjEndeMonat = Values_Mandantenstamm[5].Replace("\"", string.Empty);
                            neuemandantenstamm.WjEndeJahr = Values_Mandantenstamm[6].Replace("\"", string.Empty);
                            neuemandantenstamm.WjEndeTag = System.DateTime.DaysInMonth(System.Convert.ToInt32(neuemandantenstamm.WjEndeJahr), System.Convert.ToInt32(neuemandantenstamm.WjEndeMonat)).ToString();
                            neuemandantenstamm.WjEnde = neuemandantenstamm.WjEndeTag + "." + neuemandantenstamm.WjEndeMonat + "." + neuemandantenstamm.WjEndeJahr;
                            neuemandantenstamm.Result = true;
                            neuemandantenstamm.SteuerNummer = Values_Mandantenstamm[8].Replace("\"", string.Empty);
                            // PathOriginalFibu is the folder that holds the master file, not the
                            // folder the user selected.
                            neuemandantenstamm.PathOriginalFibu = fileInfo_OriginalFibu.DirectoryName;
                        }
                        Liste_Mandantenstamm.Clear();
                        Liste_Content_Mandantenstamm.Clear();
                    }
                    catch (Exception)
                    {
                    }
                }
                #endregion

                #region Varchar - Längen
                try
                {
                    // Derives special accounts and the lengths of account numbers from the chart
                    // of accounts. Column 8 holds the account kind and is compared in lower case.
                    // Rows with s are searched for special accounts; of the other rows, those with
                    // d count as Debitoren and all the rest as Kreditoren. An exception anywhere
                    // in this region is caught, and the method goes on without these values.
                    List<string> Liste_Kontenplan = new List<string>();
                    List<string> Liste_Kontenplan_Content = new List<string>();
                    List<int> Liste_Personenkonten_Count = new List<int>();
                    List<int> Liste_Debitoren_Count = new List<int>();
                    List<int> Liste_Kreditoren_Count = new List<int>();
                    // Only the first file whose name ends in kontenplan.txt is used. Without one,
                    // the special accounts are not set and the length lists passed on below stay
                    // empty.
                    Liste_Kontenplan = Directory.EnumerateFiles(PathZeitraum, "*kontenplan.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (Liste_Kontenplan.Count > 0)
                    {
                        // Kontoart and Kontonummer are indexes into a split row: 1 is the
                        // description that is matched, 0 is the number that is taken.
                        int Kontoart = 1;
                        int Kontonummer = 0;
                        string SuKontenObj = string.Empty;
                        string SuKontenForderungen = string.Empty;
                        string SuKontenGeldtransit = string.Empty;
                        string SuKontenKassenID = string.Empty;
                        string SuKontenEDV = string.Empty;
                        string SuKontenSpEB = string.Empty;
                        string SuSkrAnlVerb = string.Empty;

                        // Rows are split on every semicolon without quote handling, so the fixed
                        // indexes count raw fields. A description that contains a semicolon shifts
                        // the later columns. A row with fewer than nine fields throws, and the
                        // catch abandons this whole region, including the length statistics.
                        Liste_Kontenplan_Content = File.ReadLines(Liste_Kontenplan[0], encoding).Skip(1).ToList();
                        // Each of the seven scans takes the first s row whose lower-cased
                        // description starts with the given text. It keeps that row's number as an
                        // Int64 string, which drops leading zeros: 01200 becomes 1200. If no row
                        // matches, the value stays empty. A number that is not an integer throws
                        // out of the region.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                SuKontenObj = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenObj = Convert.ToString(Convert.ToInt64(SuKontenObj));
                                break;
                            }
                        }
                        // Same first-match scan for descriptions starting with forderungen aus
                        // l.u.l.; the result goes to SuKontenForderungen.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                            {
                                SuKontenForderungen = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenForderungen = Convert.ToString(Convert.ToInt64(SuKontenForderungen));
                                break;
                            }
                        }

                        // Same scan for descriptions starting with geldtransit, feeding
                        // SuKontenGeldtransit.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                SuKontenGeldtransit = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenGeldtransit = Convert.ToString(Convert.ToInt64(SuKontenGeldtransit));
                                break;
                            }
                        }

                        // Same scan for descriptions starting with kasse, feeding
                        // SuKontenKassenID.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                SuKontenKassenID = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenKassenID = Convert.ToString(Convert.ToInt64(SuKontenKassenID));
                                break;
                            }
                        }

                        // Same scan for descriptions starting with edv, feeding SuKontenEDV.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                SuKontenEDV = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenEDV = Convert.ToString(Convert.ToInt64(SuKontenEDV));
                                break;
                            }
                        }

                        // Same scan; the description has to start with the whole text
                        // saldenvortrag sachkonten 90000, digits included.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten 90000"))
                            {
                                SuKontenSpEB = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuKontenSpEB = Convert.ToString(Convert.ToInt64(SuKontenSpEB));
                                break;
                            }
                        }

                        // Same scan with the text *verb; StartsWith compares plain characters, so
                        // the asterisk is matched as a character.
                        for (int i = 0; i < Liste_Kontenplan_Content.Count; i++)
                        {
                            if (Liste_Kontenplan_Content[i].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() == "s" &
                                Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontoart).Replace("\"", string.Empty).ToLower().StartsWith("*verb"))
                            {
                                SuSkrAnlVerb = Liste_Kontenplan_Content[i].Split(';').ElementAt(Kontonummer).Replace("\"", string.Empty);
                                SuSkrAnlVerb = Convert.ToString(Convert.ToInt64(SuSkrAnlVerb));
                                break;
                            }
                        }

                        // SkrParameter receives all seven numbers, and a number is empty when no
                        // row matched. Art_Laenge_Sachkonten is then set to ermittelt whenever a
                        // chart of accounts was found, even if none of the scans matched.
                        neuemandantenstamm.SkrParameter(neuemandantenstamm, SuKontenObj, SuKontenForderungen, SuKontenGeldtransit, SuKontenKassenID, SuKontenEDV
                           , SuKontenSpEB, SuSkrAnlVerb);
                        neuemandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    // Collects the length of each personal account number after numeric
                    // normalisation: 0010001 becomes 10001 and counts as 5. Each length goes into
                    // its kind list and also into the combined list. The combined list therefore
                    // has as many entries as the Debitoren and Kreditoren lists together.
                    if (Liste_Kontenplan_Content.Count > 0)
                    {
                        for (int IB = 0; IB < Liste_Kontenplan_Content.Count(); IB++)
                        {
                            if (Liste_Kontenplan_Content[IB].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower() != "s")
                            {
                                string Account_String = Liste_Kontenplan_Content[IB].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double double_result;
                                // A number that does not parse keeps its raw text, and its
                                // character count, dots or letters included, is recorded.
                                if (Double.TryParse(Account_String, out double_result))
                                {
                                    Account_String = double_result.ToString();
                                }

                                if (Liste_Kontenplan_Content[IB].Split(';').ElementAt(8).Replace("\"", string.Empty).ToLower().Equals("d"))
                                {
                                    Liste_Debitoren_Count.Add(Account_String.Length);
                                }
                                else
                                {
                                    Liste_Kreditoren_Count.Add(Account_String.Length);
                                }
                                Liste_Personenkonten_Count.Add(Account_String.Length);
                            }
                        }
                    }

                    // Personen_Laengen gets the three lists even when they are empty, for instance
                    // when no chart of accounts was found. Result is tested right after this call.
                    // If it is false here, the record is returned at once with an empty
                    // Mandantennummer, and Provider and the saved-client data are skipped.
                    neuemandantenstamm.Personen_Laengen(neuemandantenstamm, Liste_Debitoren_Count, Liste_Kreditoren_Count, Liste_Personenkonten_Count);

                    if (!neuemandantenstamm.Result)
                    {
                        neuemandantenstamm.Mandantennummer = string.Empty;
                        Liste_Mandantenstamme.Add(neuemandantenstamm);
                        return Liste_Mandantenstamme;
                    }

                    // Art_Laenge_Personenkonten is set to ermittelt only when a length value came
                    // back.
                    if (!string.IsNullOrEmpty(neuemandantenstamm.LaengePersonenkonten))
                    {
                        neuemandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    Liste_Personenkonten_Count.Clear();
                    Liste_Kontenplan.Clear();
                    Liste_Kontenplan_Content.Clear();
                }
                catch (Exception)
                {
                }
                #endregion
            }
            else
            {
                // Reached only after a failed manual check. When ErrorResult answers OK, the
                // failed record is returned with an empty Mandantennummer. Any other answer falls
                // through, and the record is completed and returned like a successful one, still
                // with Result false.
                object error = analyse.ErrorResult(ProviderName);
                if (error.ToString() == "OK")
                {
                    neuemandantenstamm.Mandantennummer = string.Empty;
                    Liste_Mandantenstamme.Add(neuemandantenstamm);
                    return Liste_Mandantenstamme;
                }
            }

            // Provider is the short class name, MesonicWinline.
            neuemandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
            
            List<string> Liste_Mandanten = new List<string>();
            // Looks for a file named exactly dtb_mandant2.csv anywhere below the folder. If one or
            // more exist, MandantenstammGespeichert gets the record and the list of all matches.
            Liste_Mandanten = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

            if (Liste_Mandanten.Count > 0)
            {
                neuemandantenstamm.MandantenstammGespeichert(neuemandantenstamm, Liste_Mandanten);
            }

            Liste_Mandantenstamme.Add(neuemandantenstamm);

            return Liste_Mandantenstamme;
        }


        /// <summary>
        /// alle nötigen Daten einlesen
        /// </summary>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="kontenrahmen_Neu"></param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren
                                  , Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Runs the whole import in a fixed order: find the files, rebuild the column
            // dictionaries, read master data, then postings, then balances, then assets. Master
            // files are picked up only when their Chk flag is set. The balance list and the two
            // asset files are always located, and their own conditions below decide whether they
            // are read.
            FileInfo fileInfo;
            string path_Sku = string.Empty;
            string path_Deb = string.Empty;
            string path_Kred = string.Empty;
            string path_Buchungen = string.Empty;
            string path_Saldenliste = string.Empty;
            string path_Anl = string.Empty;
            string path_Anl_Spiegel = string.Empty;

            #region Textdateien holen
            // Looks at every .txt file below Path_Import. Names are matched by lower-case
            // substring in this else-if order, so each file fills at most one path. When several
            // files match the same name, the one enumerated last wins. A file such as
            // debitoren.txt found while Chk_Debitoren is off is simply not used.
            foreach (var pathTxt in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(pathTxt);
                string testfileName = fileInfo.Name.ToLower();
                if (testfileName.Contains("kontenplan.txt"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Sku = fileInfo.FullName;
                    }
                }
                else if (testfileName.Contains("debitoren.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Deb = fileInfo.FullName;
                    }
                }
                else if (testfileName.Contains("kreditoren.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Kred = fileInfo.FullName;
                    }
                }
                else if (testfileName.Contains("kontoblatt.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fileInfo.FullName;
                    }
                }
                else if (testfileName.Contains("saldenliste.txt"))
                {
                    path_Saldenliste = fileInfo.FullName;
                }
                else if (testfileName.Contains("anlagenstammblatt.txt"))
                {
                    path_Anl = fileInfo.FullName;
                }
                else if (testfileName.Contains("anlagenspiegel.txt"))
                {
                    path_Anl_Spiegel = fileInfo.FullName;
                }
            }
            #endregion

            ///Datenfelder überschreiben mit gelesenen Werten
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            /// Stammdaten Sachkonten
            if (!string.IsNullOrEmpty(path_Sku))
            {
                // DatenfelderErmitteln has just rebuilt the column dictionaries. It must run
                // before every reader, because the readers find their fields only through those
                // dictionaries. Sachkonten are read before the personal accounts, so with
                // KrWechselAktiv set the standard accounts already exist when Debitoren and
                // Kreditoren are rejected.
                Stamm_Sachkonten(path_Sku, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            /// Stammdaten Debitoren
            if (!string.IsNullOrEmpty(path_Deb))
            {
                Stamm_Debitoren(path_Deb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            /// Stammdaten Kreditoren
            if (!string.IsNullOrEmpty(path_Kred))
            {
                Stamm_Kreditoren(path_Kred, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Aufbereitung_Buchungssatz selects the posting source. 0 reads the account sheets
            // line by line, and 1 turns each balance-list row into opening and total postings. Any
            // other value adds no postings here, though the balance list below is still read.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchungen))
                {
                    Buchungen_Kontoblatt(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_Saldenliste))
                {
                    Buchungen_Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            /// Saldenliste einlesen
            if (!string.IsNullOrEmpty(path_Saldenliste))
            {
                // The balance list is read in every mode when it exists. It adds its own
                // opening-balance postings only in mode 0, and mode 1 gets them from
                // Buchungen_Saldenliste, so they are never created twice.
                Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // A missing balance list is reported, but the asset import below still runs.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // The asset import needs Chk_Anlagenbuchhaltung and the Stamm file. If the Spiegel
            // file was not found, reading its empty path throws, the catch reports the error, and
            // no asset records are created.
            if (faktoren.Chk_Anlagenbuchhaltung && !string.IsNullOrEmpty(path_Anl))
            {
                try
                {
                    List<string> Liste_orignaldateiAnlagenStamm = new List<string>();
                    // Both files are read whole, header included. Each asset reader skips the
                    // first Stamm line itself, while the Spiegel lookups scan every line.
                    Liste_orignaldateiAnlagenStamm = File.ReadAllLines(path_Anl, encoding).ToList();
                    List<string> Liste_orignaldateiAnlagenSpiegel = new List<string>();
                    Liste_orignaldateiAnlagenSpiegel = File.ReadAllLines(path_Anl_Spiegel, encoding).ToList();

                    // The order matters. AnlagenbuchhaltungStamm creates DictAnlExist from the
                    // Spiegel, and the four readers after it only test against it. Each reader
                    // parses the same lines again on its own and appends its own records, and
                    // Cancel in one reader's dialog ends only that reader.
                    AnlagenbuchhaltungStamm(Liste_orignaldateiAnlagenStamm, Liste_orignaldateiAnlagenSpiegel, faktoren
                                            , kontenrahmen_Alt, thirdPartyProvidersImport);

                    AnlagenbuchhaltungZugang(Liste_orignaldateiAnlagenStamm, Liste_orignaldateiAnlagenSpiegel, faktoren
                                            , kontenrahmen_Alt, thirdPartyProvidersImport);

                    AnlagenbuchhaltungAbgang(Liste_orignaldateiAnlagenStamm, Liste_orignaldateiAnlagenSpiegel, faktoren
                                             , kontenrahmen_Alt, thirdPartyProvidersImport);

                    Anlagenbuchhaltung_Bewegung(Liste_orignaldateiAnlagenStamm, Liste_orignaldateiAnlagenSpiegel, faktoren
                                            , kontenrahmen_Alt, thirdPartyProvidersImport);

                    AnlagenbuchhaltungBewegungSumme(Liste_orignaldateiAnlagenStamm, Liste_orignaldateiAnlagenSpiegel, faktoren
                                            , kontenrahmen_Alt, thirdPartyProvidersImport);

                    Liste_orignaldateiAnlagenSpiegel.Clear();
                    Liste_orignaldateiAnlagenStamm.Clear();
                }
                catch (Exception e)
                {
                    // Only exceptions that escape the readers end up here, such as a file that
                    // cannot be read. Errors in single rows are handled inside each reader.
                    MessageBox.Show(e.Message, "Hinweis Import Anlagevermögen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }
        #endregion

        /// <summary>
        /// Rebuilds every column dictionary from scratch, so positions from an earlier export are
        /// not kept. For each table described in an index.xml, each column Name under
        /// VariableLength is mapped to its order among those columns. The readers use that number
        /// as the field index on the split rows. With no index.xml nothing is reported, the
        /// dictionaries stay empty and the readers take no fields.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            DictAnlSpiegel = new Dictionary<string, int>();
            DictAnlStamm = new Dictionary<string, int>();
            
            List<string> Liste_IndexXml = new List<string>();
            // Matches file names ending in index.xml anywhere below Path_Import.
            Liste_IndexXml = Directory.EnumerateFiles(faktoren.Path_Import, "*index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            int zaehler_debitor = 0;
            int zaehler_kreditor = 0;
            int zaehler_sachkonto = 0;
            int zaehler_journal = 0;
            int zaehler_saldenliste = 0;
            int zaehler_anlspiegel = 0;
            int zaehler_anlstamm = 0;

            if (Liste_IndexXml.Count > 0)
            {
                // One or two index files are accepted, for example one for the accounts and one in
                // an anbu folder for the assets. Three or more are reported, and then no
                // dictionary is filled.
                if (Liste_IndexXml.Count <= 2)
                {
                    foreach (string indexfile in Liste_IndexXml)
                    {
                        var neueindex = indexfile;

                        /// ist Anlagenbuchhaltung dann nur die Felder der Anlagendateien holen
                        DirectoryInfo dir0 = new DirectoryInfo(neueindex);
                        // An index whose parent folder name contains anbu, in any letter case,
                        // supplies only the two asset tables and is then finished. The account,
                        // posting and balance tables are never taken from it.
                        if (dir0.Parent.Name.ToLower().Contains("anbu"))
                        {
                            XmlDocument document = new XmlDocument();

                            /// Document einlesen
                            try
                            {
                                // Path.Combine with one element returns that path unchanged.
                                document.Load(Path.Combine(new string[] { neueindex }));

                                // Auf alle Nodes der Datei zugreifen (//Media/Table)
                                foreach (XmlNode xnList in document.DocumentElement.SelectNodes("//Media//Table"))
                                {
                                    // Tables are recognised by a lower-case substring of their
                                    // URL. The counter restarts at 0 for each matching table, so
                                    // positions count within that table's columns.
                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("anlagenspiegel.txt"))
                                    {
                                        #region Anlagenspiegel

                                        zaehler_anlspiegel = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            // A child without a Name element throws, is skipped
                                            // with continue and does not advance the counter, so
                                            // it takes no field position. For names KONTO_NR,
                                            // KONTO_BEZ and KONTO_ART the positions become 0, 1
                                            // and 2. A repeated name keeps its first position, but
                                            // the counter still advances past it.
                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!DictAnlSpiegel.ContainsKey(datenfeld.Feld))
                                                {
                                                    DictAnlSpiegel.Add(datenfeld.Feld, zaehler_anlspiegel);
                                                }

                                                zaehler_anlspiegel++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {
                                            // A missing VariableLength node makes ChildNodes
                                            // throw, and the loop moves on to the next table of
                                            // this index. This table's remaining URL tests are
                                            // skipped.
                                            continue;
                                        }

                                        #endregion
                                    }

                                    // Same mapping for the Stamm table into DictAnlStamm. An error
                                    // here leaves the positions collected so far and ends this
                                    // table's work.
                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("anlagenstammblatt.txt"))
                                    {
                                        #region Anlagenstammblatt

                                        zaehler_anlstamm = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!DictAnlStamm.ContainsKey(datenfeld.Feld))
                                                {
                                                    DictAnlStamm.Add(datenfeld.Feld, zaehler_anlstamm);
                                                }

                                                zaehler_anlstamm++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {
                                        }

                                        #endregion
                                    }
                                }
                                // Finishes this index after its asset tables, so the general
                                // branch below does not run for it.
                                continue;
                            }
                            catch (Exception e)
                            {
                                // Load or XPath errors are shown, and the loop moves on to the
                                // next index file.
                                MessageBox.Show(e.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);

                                continue;
                            }
                        }

                        // The general branch reads the account, posting and balance tables from
                        // the index.
                        if (File.Exists(path: neueindex))
                        {

                            XmlDocument document = new XmlDocument();

                            /// Document einlesen
                            try
                            {
                                document.Load(Path.Combine(new string[] { neueindex }));

                                // Auf alle Nodes der Datei zugreifen (//Media/Table)
                                foreach (XmlNode xnList in document.DocumentElement.SelectNodes("//Media//Table"))
                                {
                                    ///Dateinamen identifizieren und dafür die jeweiligen Felder in dict speichern
                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("kontenplan.txt"))
                                    {
                                        #region Sachkonten

                                        // kontenplan.txt feeds Dict_Sachkonten. Each URL test
                                        // below is independent, so a URL containing two of the
                                        // names fills both dictionaries.
                                        zaehler_sachkonto = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, zaehler_sachkonto);
                                                }

                                                zaehler_sachkonto++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        #endregion
                                    }

                                    // debitoren.txt feeds Dict_Debitoren. The text kreditoren.txt
                                    // does not contain it, so the two tables stay apart.
                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("debitoren.txt"))
                                    {
                                        #region Debitoren

                                        zaehler_debitor = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, zaehler_debitor);
                                                }

                                                zaehler_debitor++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {


                                            continue;
                                        }

                                        #endregion
                                    }

                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("kreditoren.txt"))
                                    {
                                        #region Kreditoren

                                        // kreditoren.txt feeds Dict_Kreditoren, with positions
                                        // counted the same way.
                                        zaehler_kreditor = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, zaehler_kreditor);
                                                }

                                                zaehler_kreditor++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {


                                            continue;
                                        }

                                        #endregion
                                    }

                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("kontoblatt.txt"))
                                    {
                                        #region Kontoblatt

                                        // kontoblatt.txt feeds Dict_Buchungen.
                                        // Buchungen_Kontoblatt looks up names such as Kontonummer,
                                        // Periode and Sollbetrag there.
                                        zaehler_journal = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {

                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, zaehler_journal);
                                                }

                                                zaehler_journal++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {


                                            continue;
                                        }

                                        #endregion
                                    }

                                    if (xnList.SelectSingleNode("URL").InnerText.ToLower().Contains("saldenliste.txt"))
                                    {
                                        #region Saldenliste

                                        // saldenliste.txt feeds Dict_Saldenliste. Both Saldenliste
                                        // and Buchungen_Saldenliste read it, so a changed column
                                        // name here affects both.
                                        zaehler_saldenliste = 0;
                                        ///alles im Source of Variablelength holen
                                        XmlNode fieldVariablen = xnList.SelectSingleNode("VariableLength");

                                        try
                                        {

                                            foreach (XmlNode item in fieldVariablen.ChildNodes)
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

                                                if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                                {
                                                    thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, zaehler_saldenliste);
                                                }

                                                zaehler_saldenliste++;
                                            } //foreach
                                        }
                                        catch (Exception)
                                        {


                                        }

                                        #endregion
                                    }
                                }
                                continue;
                            }
                            catch (Exception e)
                            {
                                MessageBox.Show(e.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);

                                continue;
                            }

                        }
                        else
                        {
                            // Reached only when an enumerated index path no longer exists on disk.
                            MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Es sind zu viele index.xml vorhanden. Prüfen  Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                Liste_IndexXml.Clear();
            }
        }

        /// <summary>
        /// Reads the chart of accounts into Sachkonto records and optional Unterkonto records. Only
        /// rows whose KONTO_ART is s are taken; other kinds are ignored here. A table without
        /// KONTO_ART or KONTO_NR in the index produces no accounts at all.
        /// </summary>
        private void Stamm_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns the rows as string fields, indexed by the positions in
            // Dict_Sachkonten. The first row is the header.
            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                // zaehler is the 1-based number of the data row and is passed to ErrorResult; the
                // first row after the header is 1.
                zaehler++;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Master records carry the fiscal-year start as their date and the new client
                    // number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = 0;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out position) && line[position].Replace("\"", "").ToLower().Equals("s"))
                    {
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_NR", out position))
                        {
                            sachkonto.AltKonto = line[position].Replace("\"", "");
                            double Double_Ergebnis;
                            // Numeric normalisation drops leading zeros before the number is
                            // mapped: 0004800 becomes 4800.
                            if (Double.TryParse(sachkonto.AltKonto, out Double_Ergebnis))
                            {
                                sachkonto.AltKonto = Double_Ergebnis.ToString();
                            }
                            // Konverter_Konto_Sachkonten maps the old number to the new chart, and
                            // a result that is not numeric counts as rejected. Without
                            // KrWechselAktiv the rejection is kept in
                            // Liste_Hinweis_Konten_Sachkonten for the user. With it, the row is
                            // dropped without a note.
                            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                            double KontoDoubleResult;
                            if (!Double.TryParse(sachkonto.KONTO, out KontoDoubleResult)) //einlesen abgelehnt
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                }
                                continue;
                            }

                            #region Sachkontobezeichnung - nur bei SkrZuSkrWechsel schon alle Konten geprüft
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out position))
                            {
                                sachkonto.KURZBEZ = line[position].Replace("\"", "");
                                sachkonto.BEZEICHNUNG = line[position].Replace("\"", "");
                            }
                            #endregion

                            //besser so, weil viele Fremdanbieter einen speziellen Unterkenzeichen haben
                            //als ein Unterkonto in die Nummer invers geschrieben haben
                            //d.h. 1578.3 also 1578 mit Unterkonto 3
                            var kontoTeile = sachkonto.KONTO.Split('.');
                            // The sub-account takes over the account's name, and the main
                            // account's descriptions are emptied, so after a split the name sits
                            // only on the sub-account. Convert.ToInt64 on the client number throws
                            // if Mandant_Nummer_Neu is not numeric, and that row goes to
                            // ErrorResult.
                            if (kontoTeile.Length > 1)
                            {
                                sachkonto.KONTO = kontoTeile[0];
                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoTeile[1], sachkonto.BEZEICHNUNG, kontoTeile[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }

                            double Double_Sachkonto;
                            // Sachkonto_Nummern_Erweitern runs only when the number left after the
                            // split is numeric.
                            if (Double.TryParse(sachkonto.KONTO, out Double_Sachkonto))
                            {
                                sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                            }

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            // The sub-account is stored only if its SATZARTUKTO is UK.
                            if (unterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                        }
                    }
                }
                catch (Exception e1)
                {
                    // ErrorResult decides on the row number. OK skips to the next row. Any other
                    // answer ends the method at once, which also skips the duplicate removal and
                    // sorting below.
                    object error = sachkonto.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();

            /// doppelte Einträge löschen
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Distinct uses Sachkonto's own equality. The sort converts every KONTO with
            // Convert.ToInt64 and covers the whole list, so one non-numeric entry throws out of
            // this method.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.
                OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are sorted by main account and then by sub-account number, both as
            // numbers: 1578/3 comes before 1578/12, which comes before 1600/1.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.
                OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads customer master rows into Personenkonto records. The KONTO_NR column decides
        /// whether a row becomes an account. Name, address, country and VAT ID are copied only when
        /// the index names those columns.
        /// </summary>
        private void Stamm_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                zaehler++;

                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = 0;
                    // Without a KONTO_NR column in Dict_Debitoren no row produces an account.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_NR", out position))
                    {
                        personenkonto.AltKonto = line[position].Replace("\"", "");
                        double Double_Ergebnis;
                        if (Double.TryParse(personenkonto.AltKonto, out Double_Ergebnis))
                        {
                            personenkonto.AltKonto = Double_Ergebnis.ToString();
                        }

                        // Konverter_Konto_Personenkonten maps the normalised old number. A numeric
                        // result is scaled and range-checked; a result that is not numeric is
                        // treated as rejected.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        double KontoDoubleResult;
                        if (Double.TryParse(personenkonto.KONTO, out KontoDoubleResult))
                        {
                            // With Multiplikator_Personenkonten above 1 the number is scaled:
                            // 12345 with a factor of 10 becomes 123450. The scaled number must lie
                            // between Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren, both
                            // inclusive.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                            }

                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren
                                || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Error_Multiplizieren asks the user. OK records the account in
                                // Liste_Hinweis_Konten_Personenkonten and skips it. Any other
                                // answer ends the method and leaves ListeStammDebitoren unsorted.
                                var result = personenkonto.Error_Multiplizieren("Debitoren");

                                if (result == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                        else //einlesen abgelehnt
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else // keine Fehlermeldung - weil es ja Standardkonten aus dem vorgehenden Einlesen der SKR-Konten gibt
                            {
                                continue;
                            }
                        }
                    }
                    else // nix einlesen
                    {
                        continue;
                    }

                    #region Konten
                    // Quotes are removed from every value, and the name fills both the long and
                    // the short description.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_BEZ", out position))
                    {
                        personenkonto.BEZEICHNUNG = line[position].Replace("\"", "");
                        personenkonto.KURZBEZ = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_ZUS", out position))
                    {
                        personenkonto.BEZEICHNUNG2 = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out position))
                    {
                        personenkonto.STRASSE = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out position))
                    {
                        personenkonto.PLZ = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out position))
                    {
                        personenkonto.ORT = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LAND", out position))
                    {
                        // Replace changes every DE in the value to D, so DE becomes D. LandIsoCode
                        // keeps the value before that change, and only when it is exactly two
                        // characters long.
                        personenkonto.LAND = line[position].Replace("\"", "").Replace("DE", "D");

                        if (line[position].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = line[position].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USTID_STAMM", out position))
                    {
                        personenkonto.USTID = line[position].Replace("\"", "");
                    }
                    #endregion

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception e1)
                {
                    // Same row rule as the other readers: OK continues with the next row, and
                    // anything else returns before the sort.
                    object error = personenkonto.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();

            // Sorts by the new account number as a number, so 9000 comes before 10000.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Works like Stamm_Debitoren for suppliers. It differs only in using Dict_Kreditoren, the
        /// Kreditoren range, the dialog text and ListeStammKreditoren, so a change to one method
        /// usually belongs in both.
        /// </summary>
        private void Stamm_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                zaehler++;

                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = 0;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_NR", out position))
                    {
                        personenkonto.AltKonto = line[position].Replace("\"", "");
                        double Double_Ergebnis;
                        if (Double.TryParse(personenkonto.AltKonto, out Double_Ergebnis))
                        {
                            personenkonto.AltKonto = Double_Ergebnis.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double KontoDoubleResult;
                        if (Double.TryParse(personenkonto.KONTO, out KontoDoubleResult))
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Scaling works as for Debitoren: 2345 with a factor of 100
                                // becomes 234500.
                                personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();
                            }
                            // The range check uses Neu_Skr_Von_Kreditoren and
                            // Neu_Skr_Bis_Kreditoren, both inclusive, after the optional scaling.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren
                                || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                var result = personenkonto.Error_Multiplizieren("Kreditoren");

                                if (result == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                        else //einlesen abgelehnt
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else // keine Fehlermeldung - weil es ja Standardkonten aus dem vorgehenden Einlesen der SKR-Konten gibt
                            {
                                continue;
                            }
                        }
                    }
                    else // nix einlesen
                    {
                        continue;
                    }

                    #region Konten
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_BEZ", out position))
                    {
                        personenkonto.BEZEICHNUNG = line[position].Replace("\"", "");
                        personenkonto.KURZBEZ = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_ZUS", out position))
                    {
                        personenkonto.BEZEICHNUNG2 = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out position))
                    {
                        personenkonto.STRASSE = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out position))
                    {
                        personenkonto.PLZ = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out position))
                    {
                        personenkonto.ORT = line[position].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LAND", out position))
                    {
                        // As for Debitoren, every DE becomes D, and LandIsoCode is set only for
                        // two-character values.
                        personenkonto.LAND = line[position].Replace("\"", "").Replace("DE", "D");

                        if (line[position].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = line[position].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USTID_STAMM", out position))
                    {
                        personenkonto.USTID = line[position].Replace("\"", "");
                    }
                    #endregion

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception e1)
                {
                    object error = personenkonto.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();

            // Numeric sort by the new account number.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each account-sheet row into one Buchung against Neu_Skr_VerrechnungsKonto. Rows
        /// are dropped without a message when the account is empty, the chart says to skip the
        /// account, the document date does not parse, the amount nets to zero, or the raw period is
        /// exactly 0. A rejected account is noted in Liste_Hinweis_Konten_Buchungen.
        /// </summary>
        private void Buchungen_Kontoblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules: the dot is the decimal separator and a comma
            // groups thousands, so 1,234.50 reads as 1234.5.
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string Wirtschaftsjahr = string.Empty;
                zaehler++;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int position = 0;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out position))
                    {
                        // An empty account number marks a row without a posting, and the row is
                        // skipped.
                        buchung.AltKonto = line[position].Replace("\"", "");
                        if (string.IsNullOrEmpty(buchung.AltKonto))
                        {
                            continue;
                        }
                        double double_result;
                        if (Double.TryParse(buchung.AltKonto, out double_result))
                        {
                            buchung.AltKonto = double_result.ToString();
                        }

                        // SkipKonto_Check gets the number as an integer string when it parses as a
                        // number, and the raw text otherwise. true means the account is left out.
                        bool result_false = false;
                        double konto_Double;
                        if (Double.TryParse(buchung.AltKonto, out konto_Double))
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (result_false) //ja dann skippen
                        {
                            continue;
                        }

                        // Ermitteln_Konto derives the new account and may fill the Unterkonto. A
                        // rejected account goes to Liste_Hinweis_Konten_Buchungen instead of the
                        // postings.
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

                    // Periode becomes the fiscal month, limited to 1 through 12. 0 becomes 1, and
                    // 13 or more becomes 12, so a closing period 14 lands in month 12. A period
                    // that is not a number throws and goes to ErrorResult.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out position))
                    {
                        Wirtschaftsjahr = line[position].Replace("\"", string.Empty);
                        buchung.WjMonat = Convert.ToInt32(line[position].Replace("\"", string.Empty));
                        if (buchung.WjMonat == 0)
                        {
                            buchung.WjMonat = 1;
                        }
                        else if (buchung.WjMonat >= 13)
                        {
                            buchung.WjMonat = 12;
                        }
                        // The posting day is the date that faktoren.BuchungsMonat returns for the
                        // limited month. The calendar month and year are then read back from that
                        // date text with the current culture.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out position))
                    {
                        // Dashes become dots before the date is parsed with the current culture. A
                        // date that does not parse drops the row, while a missing Belegdatum
                        // column lets the row through.
                        buchung.BELEGDATUM = line[position].Replace("\"", "").Replace("-", ".");
                        if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime tryresult))
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out position))
                    {
                        // The raw counter-account goes to BU_FREIESFELD1, with DIVERSE replaced by
                        // 0, and the counter-account derived by Ermitteln_Gegenkonto goes to
                        // BU_FREIESFELD2. The posting's own GEGENKONTO is set to the clearing
                        // account further down.
                        buchung.BU_FREIESFELD1 = line[position].Replace("\"", "").Replace("DIVERSE", "0");
                        buchung.AltGegenkonto = buchung.BU_FREIESFELD1;
                        buchung.BU_FREIESFELD2 = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    }

                    // AltGegenkonto falls back to the clearing account when it is empty or not an
                    // Int64, such as a text value or a number with decimals.
                    if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                    {
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); //sonst wird er in IntoImtoBuchungsUnit sowieso auf Konto gesetzt - bringt hier nix
                    }
                    else
                    {
                        long AltGegenkonto_Int64;
                        if (Int64.TryParse(buchung.AltGegenkonto, out AltGegenkonto_Int64))
                        {
                            buchung.AltGegenkonto = buchung.AltGegenkonto;
                        }
                        else
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); //sonst wird er in IntoImtoBuchungsUnit sowieso auf Konto gesetzt - bringt hier nix
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sollbetrag", out position))
                    {
                        // Each side is rounded to cents before netting. Soll 150.00 and Haben 0
                        // give BETRAG 150; Soll 0 and Haben 80.25 give -80.25. A missing column
                        // counts as 0 on that side.
                        buchung.BetragSoll = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Habenbetrag", out position))
                    {
                        buchung.BetragHaben = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }

                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);

                    // Rows that net to zero produce no posting.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out position))
                    {
                        buchung.BELEGNR = line[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out position))
                    {
                        buchung.BUCHUNGSTEXT = line[position].Replace("\"", "").Replace(";", "-");
                    }

                    // This tests the raw period text, so a period written exactly as 0 is dropped
                    // even though its month was raised to 1 above. Other forms such as 00 are kept
                    // in month 1.
                    if (Wirtschaftsjahr.Equals("0"))
                    {
                        continue;
                    }

                    // Every kept row gets BUCHUNGSSL 4 and Neu_Skr_VerrechnungsKonto as
                    // GEGENKONTO.
                    buchung.BUCHUNGSSL = "4";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e1)
                {
                    // The row rule of ErrorResult applies: OK continues, and anything else stops
                    // reading the remaining rows.
                    object error = buchung.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();
        }

        /// <summary>
        /// Replaces single postings with up to three postings per balance-list row. The opening
        /// balance gets BUCHUNGSSL 7 against a carry-forward account. The year's debit total and
        /// the negated credit total get BUCHUNGSSL 4 against the clearing account. The first
        /// Buchung only resolves the account and is never stored.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                zaehler++;

                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // IB_Buchungskreis stays 0. The three _AB values carry the resolved account from
                // the first Buchung to the new Buchung objects created below.
                int IB_Buchungskreis = 0;
                string ALTKONTO_AB = string.Empty;
                string Konto_AB = string.Empty;
                string UktoKonto = string.Empty;

                try
                {
                    int position = 0;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto", out position))
                    {
                        // A row with an empty account is skipped.
                        if (string.IsNullOrEmpty(line[position].Replace("\"", "")))
                        {
                            continue;
                        }

                        buchung.AltKonto = line[position].Replace("\"", string.Empty);
                        double double_result;
                        if (Double.TryParse(buchung.AltKonto, out double_result))
                        {
                            buchung.AltKonto = double_result.ToString();
                        }
                        bool result_false = false;
                        double konto_Double;
                        if (Double.TryParse(buchung.AltKonto, out konto_Double))
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (result_false) //ja dann skippen
                        {
                            continue;
                        }

                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        #region saved mit Neuzuordnungen in dict
                        // The resolved account data is kept in locals because the variable buchung
                        // is replaced by a new object for each posting below.
                        ALTKONTO_AB = buchung.AltKonto;
                        Konto_AB = buchung.KONTO;
                        UktoKonto = buchung.UKONTO_KONTO;
                        #endregion
                        //kennzeichnet ein Personenkonto, das als SachKonto verwendet wird
                        //wenn ja dann brauchen wir für den SV keine Saldenvortragsbuchungen
                        if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                            | buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                            | buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Soll", out position))
                    {
                        saldo.EbSoll = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Haben", out position))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }

                    // Opening balance is the EB debit minus the EB credit, rounded to cents: 1000
                    // and 250 give 750, which is posted as +750. An account with a larger credit
                    // gets a negative amount, and a zero balance produces no opening posting.
                    saldo.EbSaldo = Math.Round((saldo.EbSoll - saldo.EbHaben), 2);

                    if (saldo.EbSaldo != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = IB_Buchungskreis;

                        buchung.BUCHUNGSSL = "7";

                        buchung.AltKonto = ALTKONTO_AB;
                        buchung.KONTO = Konto_AB;
                        buchung.UKONTO_KONTO = UktoKonto;
                        // The carry-forward account is chosen from the old number scaled by each
                        // factor. If the number scaled by Multiplikator_Sachkonten is at most
                        // Neu_Skr_Bis_Sachkonten, it is Neu_Skr_Sv_Sach. If the number scaled by
                        // Multiplikator_Personenkonten lies in the Debitoren range, it is
                        // Neu_Skr_Sv_Deb. Otherwise it is Neu_Skr_Sv_Kred. With both factors 1,
                        // limit 9999 and Debitoren 10000 to 69999, old account 12000 gets
                        // Neu_Skr_Sv_Deb. An old number that is not an integer throws.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                                 & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        buchung.BETRAG = saldo.EbSaldo;
                        // Opening postings are always dated in fiscal month 1.
                        buchung.WjMonat = 1;

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The document number joins the new account and the month with an
                        // underscore, for example 1200_1.
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Soll", out position))
                    {
                        // The year totals are not rounded. A non-zero debit total becomes one
                        // positive posting.
                        saldo.JvkzSoll = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                    }

                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = IB_Buchungskreis;

                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = ALTKONTO_AB;
                        buchung.KONTO = Konto_AB;
                        buchung.UKONTO_KONTO = UktoKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        buchung.BETRAG = saldo.JvkzSoll;
                        // The month comes from Saldo_LetzterMonat_WjMonat, called with the WjMonat
                        // of the fresh Buchung.
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Haben", out position))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                    }

                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = IB_Buchungskreis;

                        buchung.BUCHUNGSSL = "4";

                        buchung.AltKonto = ALTKONTO_AB;
                        buchung.KONTO = Konto_AB;
                        buchung.UKONTO_KONTO = UktoKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        // The credit total is negated, so a credit of 800 becomes BETRAG -800
                        // against the clearing account.
                        buchung.BETRAG = saldo.JvkZHaben * -1;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception e1)
                {
                    // ErrorResult is called on whichever Buchung the variable holds at that
                    // moment, which may already be one of the new postings.
                    object error = buchung.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();
        }

        /// <summary>
        /// Reads the balance list account by account and computes opening, year and closing
        /// balances in a Saldo. In posting mode 0 it also adds one opening-balance posting for each
        /// account whose opening balance is not zero. Rows are skipped for an empty account, for
        /// the three carry-forward accounts themselves and for accounts the chart says to skip.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            var originaldatei = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;
            foreach (var line in originaldatei.Skip(1))
            {
                zaehler++;

                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Balances are dated at the fiscal-year end and use the clearing account as
                    // counter-account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    int position = 0;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto", out position))
                    {
                        if (string.IsNullOrEmpty(line[position].Replace("\"", string.Empty)))
                        {
                            continue;
                        }

                        saldo.AltKonto = line[position].Replace("\"", "");
                        double Double_Ergebnis;
                        if (Double.TryParse(saldo.AltKonto, out Double_Ergebnis))
                        {
                            saldo.AltKonto = Double_Ergebnis.ToString();
                        }
                        // Konverter_Konto_Kontenplan maps the number, and anything after a dot is
                        // dropped. 1578.3 is therefore treated as 1578, and no sub-account is
                        // created here.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        var kontoTeile = saldo.KONTO.Split('.');
                        if (kontoTeile.Length > 1)
                        {
                            saldo.KONTO = kontoTeile[0];
                        }
                        #region Konto prüfen - Standardkontenzuordnung in der DLL!!
                        // NEU_KontoNummernErweiternKonto gets the new account as a number. A
                        // result that is not numeric throws in Convert.ToInt64 and goes to the row
                        // handling.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                        #endregion
                    }
                    else
                    {
                        continue;
                    }

                    // Rows for the carry-forward accounts Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb and
                    // Neu_Skr_Sv_Kred are not carried forward themselves.
                    if (Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach)
                        | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb)
                        | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred))
                    {
                        continue;
                    }

                    ///Anfang Standardkontenzuweisung

                    bool result_false = false;
                    // The skip test uses the old number, normalised to an integer string when
                    // numeric.
                    double konto_Double;
                    if (Double.TryParse(saldo.AltKonto, out konto_Double))
                    {
                        result_false = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                    }
                    else
                    {
                        result_false = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                    }

                    if (result_false) //ja dann skippen
                    {
                        continue;
                    }

                    ///Ende Standardkontenzuweisung

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Name", out position))
                    {
                        // The account name is taken from the Name column.
                        saldo.BEZEICHNUNG = line[position].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Soll", out position))
                    {
                        saldo.EbSoll = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-Wert_Haben", out position))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(line[position].Replace("\"", string.Empty), culture), 2);
                    }

                    // Opening balance is EB debit minus EB credit. The closing balance is the
                    // opening balance plus the year's debit minus the year's credit, each rounded
                    // to cents. EB 1000/0 with year 300/200 gives EbSaldo 1000, JahrBewegung 100
                    // and EndSaldo 1100.
                    saldo.EbSaldo = Math.Round((saldo.EbSoll - saldo.EbHaben), 2);

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Soll", out position))
                    {
                        saldo.JvkzSoll = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                        // The year totals are stored twice, as JvkzSoll/JvkZHaben and as
                        // Soll12/Haben12.
                        saldo.Soll12 = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Summe_WJ_Haben", out position))
                    {
                        saldo.JvkZHaben = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                        saldo.Haben12 = Convert.ToDouble(line[position].Replace("\"", string.Empty), culture);
                    }

                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll - saldo.JvkZHaben), 2);

                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben), 2);

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

                    // Only in posting mode 0. In mode 1, Buchungen_Saldenliste has already created
                    // the opening postings.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();

                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto = saldo.AltKonto;

                        buchung.KONTO = saldo.KONTO;
                        #region Konto prüfen - Standardkontenzuordnung in der DLL!!
                        result_false = false;
                        if (Double.TryParse(buchung.AltKonto, out konto_Double))
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            result_false = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (result_false) //ja dann skippen
                        {
                            continue;
                        }

                        #endregion
                        // Opening postings carry document number SV and BUCHUNGSSL 7, and use the
                        // fiscal-year start as both posting date and document date.
                        buchung.BELEGNR = "SV";
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        // Here the carry-forward account is chosen from the new account number. Up
                        // to Neu_Skr_Bis_Sachkonten it is Neu_Skr_Sv_Sach, within the Debitoren
                        // range Neu_Skr_Sv_Deb, and otherwise Neu_Skr_Sv_Kred. With limit 9999 and
                        // Debitoren 10000 to 69999, account 70001 gets Neu_Skr_Sv_Kred.
                        if (Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren &
                                 Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception e1)
                {
                    // ErrorResult decides: OK continues with the next row, and anything else ends
                    // the method before the sort.
                    object error = saldo.ErrorResult(e1, zaehler);
                    if (error.ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            originaldatei.Clear();

            // Sorts ListeSaldenSachkonten by account as a number, converting each KONTO with
            // Convert.ToInt64.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private string WgIdNormalisieren(string wert)
        {
            if (Int64.TryParse(wert, out Int64 zahl))
            {
                return zahl.ToString();
            }

            return wert.Replace(" ", string.Empty);
        }

        /// <summary>
        /// Builds the asset master record, the development row and the opening movement for each
        /// Stamm row whose inventory number is also in the Spiegel. Field positions in the Stamm
        /// row come from DictAnlStamm. Spiegel values are taken at fixed column indexes from the
        /// first Spiegel line that has the same normalised inventory number.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren
                                            , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Created anew here on every run. AnlagenbuchhaltungZugang, AnlagenbuchhaltungAbgang,
            // Anlagenbuchhaltung_Bewegung and AnlagenbuchhaltungBewegungSumme test against it, so
            // they must run after this method.
            DictAnlExist = new Dictionary<string, int>();
            // en-US number rules are used for every amount from both files.
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // 1 Dict_Anlagenspiegel - zum Abgleich des Anfangsbestands
            foreach (var lineSpiegel in listeOriginalAnlagenSpiegel.Skip(1))
            {

                // Each Spiegel line is parsed with quote handling first. If TextFieldParser
                // throws, it is parsed again with quotes treated as ordinary characters.
                string[] Values;
                #region den Anspiegel einlesen
                try
                {
                    StringReader strSpiegel = new StringReader(lineSpiegel);
                    TextFieldParser parsSpiegel = new TextFieldParser(strSpiegel)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = parsSpiegel.ReadFields();
                    parsSpiegel.Dispose();
                    strSpiegel.Dispose();
                    strSpiegel = null;
                }
                catch (Exception)
                {
                    StringReader strSpiegel = new StringReader(lineSpiegel);

                    TextFieldParser parsSpiegel = new TextFieldParser(strSpiegel)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = parsSpiegel.ReadFields();
                    parsSpiegel.Dispose();
                    strSpiegel.Dispose();
                    strSpiegel = null;
                }
                #endregion

                string Inventarnummer = string.Empty;

                // Inventory numbers are normalised the same way in both passes. A pure integer
                // loses its leading zeros, so 00042 becomes 42, and anything else loses its
                // spaces, so A 12 becomes A12. Each number is kept once.
                long double_result;
                if (long.TryParse(Values[2].Replace("\"",""), out double_result))
                {
                    Inventarnummer = double_result.ToString();
                }
                else
                {
                    Inventarnummer = Values[2].Replace("\"", "").Replace(" ", string.Empty);
                }

                if (!DictAnlExist.ContainsKey(Inventarnummer))
                {
                    DictAnlExist.Add(Inventarnummer, 0);
                }

            }

            // Skip(1) drops the Stamm header. Each remaining row is parsed, filtered and turned
            // into records on its own.
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                string[] Values;

                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung_Zugang = new Inventarentwicklung();
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();
                string KontenInventarnummer = string.Empty;

                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    // Without a FIBU-Konto column the row is skipped. A value that is not an
                    // integer leaves FibuKonto at its default and skips the account conversion. An
                    // integer is mapped through Konverter_Konto_Kontenplan and must come back
                    // numeric, or Convert.ToInt64 throws into the row dialog.
                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"",""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
							if (kontoTeile.Length>1)
							{
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto),faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    // The normalised number becomes Inventarnummer, WgId and KontenInventarnummer,
                    // which the Spiegel lookup below compares with the normalised column 2.
                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }
                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Anlagenstamm.Inventarnummer;
                    }

                    // Assets missing from the Spiegel are skipped. Stamm 00042 is kept when the
                    // Spiegel holds 42 or 0042, since both normalise to 42.
                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }

                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    // Bezeichnung2 is appended after one space, and only when it is not empty.
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung + " " + Values[position].Replace("\"", "");
                    }

                    // AfA-Art is mapped: empty and 3 become 80 with the text keine Afa, 0 becomes
                    // 1 with the text Linear, and other values are kept without a text.
                    // Kennzeichen 2 then overrides this with 4 and GWG. The Spiegel check below
                    // can still override either result with 80.
                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    // Both dates must parse with the current culture, or the row is skipped.
                    // Anschaffungsdatum keeps its text with dashes turned into dots.
                    // Inbetriebnahmedatum is rewritten as a short date in the current culture.
                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    // Nutzungsdauer is given in years and stored in months: 5 becomes 60. A value
                    // that is not an integer leaves the months unset.
                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        // The value is tested with the current culture but converted with en-US
                        // rules. It fills AKHKEndeWj until a disposal below sets it to zero.
                        if (Double.TryParse(Values[position].Replace("\"", ""), out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Scans every Spiegel line, header included, splitting on every semicolon
                    // without quote handling. The first line whose normalised column 2 equals the
                    // inventory number supplies the values and ends the scan. A line that fails
                    // shows its column 0 with the error, and the scan goes on.
                    foreach (var line2 in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (KontenInventarnummer == WgIdNormalisieren(line2.Split(';').ElementAt(2).Replace("\"", "")))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                // Column 8 goes to AKHKBeginnWj, 11 to Akhk_Zugang, 12 to
                                // Akhk_Abgang, 15 to Afa_Zugang, 18 to NAfaWjEnd, 19 to
                                // StWertWjBeg and 21 to StWertWjEnd. Each value is rounded to
                                // cents.
                                inventarentwicklung_Zugang.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                // A zero in column 15 sets Afa_Art to 80 with keine Afa, whatever
                                // the Stamm row said.
                                if (inventarentwicklung_Zugang.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                // NAfaVj is column 18 minus column 15: 3000 and 1000 give 2000.
                                // Without a matching Spiegel line all these values stay at their
                                // defaults.
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;

                                Anlagenstamm.StWertWjBeg = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(19).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;
                                Anlagenstamm.StWertWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(21).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // An asset with additions this year gets no opening values, and one with
                    // disposals no closing values. Once AKHKBeginnWj is 0, NAfaVj is cleared too.
                    // An addition of 5000 therefore sets AKHKBeginnWj, StWertWjBeg and NAfaVj to
                    // 0.
                    if (inventarentwicklung_Zugang.Akhk_Zugang > 0)
                    {
                        Anlagenstamm.AKHKBeginnWj = 0;

                        Anlagenstamm.StWertWjBeg = 0;
                    }

                    if (inventarentwicklung_Zugang.Akhk_Abgang > 0)
                    {
                        Anlagenstamm.AKHKEndeWj = 0;
                        Anlagenstamm.StWertWjEnd = 0;
                    }

                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        Anlagenstamm.NAfaVj = 0; // hat im Subversion geklappt
                    }
                    #endregion

                    Anlagenstamm.Restwert = 1;
                    Anlagenstamm.UebDegLin = "1";
                    Anlagenstamm.WirkGlAfaBetrag = "1";
                    Anlagenstamm.Rundung = "1";
                    Anlagenstamm.UstObjekt = "1";
               
                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung_Zugang.Buchungskreis = 0;
                    // The development row copies the master values. Its Buchwert additions and
                    // disposals are set equal to the acquisition additions and disposals from the
                    // Spiegel.
                    inventarentwicklung_Zugang.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung_Zugang.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung_Zugang.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung_Zugang.GesNd = Anlagenstamm.NutzungsdauerMonate;
                    inventarentwicklung_Zugang.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung_Zugang.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung_Zugang.Akhk_EndeWj = Anlagenstamm.AKHKEndeWj;
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Akhk_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Abgang = inventarentwicklung_Zugang.Akhk_Abgang;
                    inventarentwicklung_Zugang.Buchwert_Zuschreibung = inventarentwicklung_Zugang.Akhk_Zuschreibung;
                    inventarentwicklung_Zugang.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                    inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;

                    inventarentwicklung_Zugang.Afa_BeginnDatum = Anlagenstamm.Afa_BeginnDatum;
                    inventarentwicklung_Zugang.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung_Zugang.Afa_EndeWj = Anlagenstamm.NAfaWjEnd;
                    inventarentwicklung_Zugang.Afa_Art = Anlagenstamm.Afa_Art;
                    inventarentwicklung_Zugang.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    // Master and development rows are added for every kept asset, including assets
                    // added or disposed of this year.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(Anlagenstamm);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung_Zugang);

                    // The opening movement has BewegArtNr 100 with the text Vortrag and is dated
                    // at the fiscal-year start. It carries the opening book value, the opening
                    // acquisition value and NAfaVj.
                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Anlagenstamm.WgId;
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung_Zugang.BewegArtNr = "100";
                    inventarBewegung_Zugang.BewegArtText = "\"Vortrag\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "i";
                    inventarBewegung_Zugang.StWert = Anlagenstamm.StWertWjBeg.ToString();
                    inventarBewegung_Zugang.AhkBetrag = Anlagenstamm.AKHKBeginnWj.ToString();
                    inventarBewegung_Zugang.NAfa = Anlagenstamm.NAfaVj;

                    // It is stored only when the opening acquisition value is not zero, so assets
                    // added this year get none.
                    if (Convert.ToDouble(inventarBewegung_Zugang.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                    }
                }
                catch (Exception e1)
                {
                    // The dialog lets the user skip this asset with OK or stop this reader with
                    // Cancel; the asset readers that follow still run.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
        }

        /// <summary>
        /// Adds one addition movement for each asset that shows additions in the Spiegel. Rows are
        /// parsed and filtered exactly as in AnlagenbuchhaltungStamm. Only the movement is stored,
        /// and each stored movement adds one to Anzahl_Inventar_Zugang.
        /// </summary>
        private void AnlagenbuchhaltungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren
                                              , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            #region Zugang

            // The Stamm header is skipped, and every other row is processed independently of the
            // previous reader's results.
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                string[] Values;

                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung_Zugang = new Inventarentwicklung();
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();

                string KontenInventarnummer = string.Empty;
                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    // The account conversion matches AnlagenbuchhaltungStamm, so the movement is
                    // booked on the same new account as the master record.
                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }
                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Anlagenstamm.Inventarnummer;
                    }

                    // Uses the DictAnlExist that AnlagenbuchhaltungStamm built.
                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }

                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung + " " + Values[position].Replace("\"", "");
                    }

                    // Afa_Art is derived as in AnlagenbuchhaltungStamm, but only this method's own
                    // objects use it.
                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    // An unparsable acquisition date skips the asset. That date also becomes the
                    // movement date below.
                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        if (Double.TryParse(Values[position].Replace("\"", ""), out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Same first-match scan over the Spiegel lines as in AnlagenbuchhaltungStamm.
                    foreach (var line2 in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (KontenInventarnummer == WgIdNormalisieren(line2.Split(';').ElementAt(2).Replace("\"", "")))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                if (inventarentwicklung_Zugang.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;

                                // The book value at year start is set to 0 in place of column 19,
                                // since an addition has no opening book value in this record.
                                Anlagenstamm.StWertWjBeg = 0;
                                Anlagenstamm.StWertWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(21).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // With additions present, the opening acquisition value and book value are
                    // zero.
                    if (inventarentwicklung_Zugang.Akhk_Zugang > 0)
                    {
                        Anlagenstamm.AKHKBeginnWj = 0;

                        Anlagenstamm.StWertWjBeg = 0;
                    }


                    // Once the opening acquisition value is 0, NAfaVj is cleared as well.
                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        Anlagenstamm.NAfaVj = 0; // hat im Subversion geklappt
                    }
                    #endregion

                    Anlagenstamm.Restwert = 1;
                    Anlagenstamm.UebDegLin = "1";
                    Anlagenstamm.WirkGlAfaBetrag = "1";
                    Anlagenstamm.Rundung = "1";
                    Anlagenstamm.UstObjekt = "1";

                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung_Zugang.Buchungskreis = 0;
                    // The development row is filled but is not added to any list in this method.
                    inventarentwicklung_Zugang.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung_Zugang.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung_Zugang.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung_Zugang.GesNd = Anlagenstamm.NutzungsdauerMonate;
                    inventarentwicklung_Zugang.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung_Zugang.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung_Zugang.Akhk_EndeWj = Anlagenstamm.AKHKEndeWj;
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Akhk_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Abgang = inventarentwicklung_Zugang.Akhk_Abgang;
                    inventarentwicklung_Zugang.Buchwert_Zuschreibung = inventarentwicklung_Zugang.Akhk_Zuschreibung;
                    inventarentwicklung_Zugang.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                    inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;

                    inventarentwicklung_Zugang.Afa_BeginnDatum = Anlagenstamm.Afa_BeginnDatum;
                    inventarentwicklung_Zugang.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung_Zugang.Afa_EndeWj = Anlagenstamm.NAfaWjEnd;
                    inventarentwicklung_Zugang.Afa_Art = Anlagenstamm.Afa_Art;
                    inventarentwicklung_Zugang.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    // Movement 1300 is dated at the acquisition date and booked on the asset's
                    // account, with its name as text. It carries the addition from column 11 as
                    // the acquisition amount, with book value 0 and depreciation 0.
                    inventarBewegung_Zugang.KontoNrNeu = Anlagenstamm.FibuKonto;
                    inventarBewegung_Zugang.BuchTxt = Anlagenstamm.InventarBezeichnung;
                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Anlagenstamm.WgId;
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegDatum = Anlagenstamm.AKHKDatum;
                    inventarBewegung_Zugang.BewegArtNr = "1300"; //1300 Zugang plus  1310 Zugang durch IFB  1320 Zugang Umbuchung
                    inventarBewegung_Zugang.BewegArtText = "\"Zugang plus\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "e";//"e" = planmäßige AfA 
                    inventarBewegung_Zugang.StWert = "0";
                    inventarBewegung_Zugang.AhkBetrag = inventarentwicklung_Zugang.Akhk_Zugang.ToString();
                    inventarBewegung_Zugang.NAfa = 0;

                    if (inventarentwicklung_Zugang.Akhk_Zugang != 0) //kann ja auch mal Null sein
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                        // Counts only the movements that were stored.
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                    }
                }
                catch (Exception e1)
                {
                    // OK skips this asset, and Cancel ends only this reader.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
            #endregion Zugang
        }

        /// <summary>
        /// Adds one full-disposal movement for each asset that has a disposal date and a non-zero
        /// disposal in the Spiegel. The depreciation to write off is derived from the opening
        /// values and this year's depreciation. Only the movement is stored, and each one adds to
        /// Anzahl_Inventar_Abgang.
        /// </summary>
        private void AnlagenbuchhaltungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren
                                              , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            #region Abgang

            // Rows are parsed and filtered as in AnlagenbuchhaltungStamm, with the extra
            // disposal-date test below.
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                string[] Values;

                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung_Zugang = new Inventarentwicklung();
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();

                string KontenInventarnummer = string.Empty;
                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }
                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Anlagenstamm.Inventarnummer;
                    }

                    // Only inventory numbers found in the Spiegel can produce a disposal.
                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }

                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung + " " + Values[position].Replace("\"", "");
                    }

                    // Afa_Art is mapped the same way as in the other asset readers.
                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        if (Double.TryParse(Values[position].Replace("\"", ""), out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    // An empty or unparsable Abgangsdatum skips the asset, while a missing column
                    // does not. The date text, with dashes turned into dots, becomes the movement
                    // date.
                    if (DictAnlStamm.TryGetValue("Abgangsdatum", out position))
                    {
                        if (string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                        {
                            continue;
                        }

                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            inventarBewegung_Zugang.BewegDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }



                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Same Spiegel scan as in AnlagenbuchhaltungStamm, with the changes made in
                    // the matched branch.
                    foreach (var line2 in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (KontenInventarnummer == WgIdNormalisieren(line2.Split(';').ElementAt(2).Replace("\"", "")))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                // Here the opening acquisition value leaves out this year's
                                // additions: column 8 of 12000 and column 11 of 2000 give 10000.
                                Anlagenstamm.AKHKBeginnWj = Anlagenstamm.AKHKBeginnWj - inventarentwicklung_Zugang.Akhk_Zugang;
                                inventarentwicklung_Zugang.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                if (inventarentwicklung_Zugang.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;

                                Anlagenstamm.StWertWjBeg = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(19).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;
                                // Column 20 goes to the development row's Buchwert_Abgang. The
                                // book value at year end is 0 for a disposed asset.
                                inventarentwicklung_Zugang.Buchwert_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(20).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;
                                Anlagenstamm.StWertWjEnd = 0;
                                inventarentwicklung_Zugang.Buchwert_EndeWj = 0;
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }
                    #endregion

                    // Assets with no disposal amount in column 12, or with no matching Spiegel
                    // line, stop here.
                    if (inventarentwicklung_Zugang.Akhk_Abgang == 0)
                    {
                        continue;
                    }

                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung_Zugang.Buchungskreis = 0;
                    // The development row is filled but is not added to any list in this method.
                    inventarentwicklung_Zugang.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung_Zugang.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung_Zugang.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung_Zugang.GesNd = Anlagenstamm.NutzungsdauerMonate;
                    inventarentwicklung_Zugang.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung_Zugang.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung_Zugang.Akhk_EndeWj = Anlagenstamm.AKHKEndeWj;
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Akhk_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Zuschreibung = inventarentwicklung_Zugang.Akhk_Zuschreibung;
                    inventarentwicklung_Zugang.Buchwert_EndeWj = 0;
                    inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;

                    inventarentwicklung_Zugang.Afa_BeginnDatum = Anlagenstamm.Afa_BeginnDatum;
                    inventarentwicklung_Zugang.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung_Zugang.Afa_EndeWj = Anlagenstamm.NAfaWjEnd;
                    inventarentwicklung_Zugang.Afa_Art = Anlagenstamm.Afa_Art;

                    inventarentwicklung_Zugang.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    if (inventarentwicklung_Zugang.Akhk_Abgang != 0)
                    {
                        inventarentwicklung_Zugang.Afa_Abgang = Math.Round(Anlagenstamm.NAfaWjEnd,2);
                    }
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Afa_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Afa = 0;
                    // Depreciation written off is the opening acquisition value minus the opening
                    // book value plus this year's depreciation. With 10000, 4000 and 1000 this
                    // gives 7000 for NAfaWjEnd, for the movement's NAfa and for Afa_Abgang, and
                    // 6000 for NAfaVj.
                    Anlagenstamm.NAfaWjEnd = Anlagenstamm.AKHKBeginnWj - Anlagenstamm.StWertWjBeg + inventarentwicklung_Zugang.Afa_Zugang;
                    inventarBewegung_Zugang.NAfa = Anlagenstamm.AKHKBeginnWj - Anlagenstamm.StWertWjBeg + inventarentwicklung_Zugang.Afa_Zugang;
                    inventarentwicklung_Zugang.Afa_Abgang = Anlagenstamm.NAfaWjEnd;
                    Anlagenstamm.NAfaVj = Anlagenstamm.AKHKBeginnWj - Anlagenstamm.StWertWjBeg; // hat im Subversion geklappt

                    // Movement 4100 with the text Vollabgang is booked on the asset's account,
                    // with its name as text.
                    inventarBewegung_Zugang.KontoNrNeu = Anlagenstamm.FibuKonto;
                    inventarBewegung_Zugang.BuchTxt = Anlagenstamm.InventarBezeichnung;
                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Anlagenstamm.WgId;
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegArtNr = "4100"; //4000 plan.Abgang  4010 Schadensabgang... 
                    inventarBewegung_Zugang.BewegArtText = "\"Vollabgang\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "e";//"e" = planmäßige AfA 
                    // The book value at disposal is the opening book value minus this year's
                    // depreciation, so 4000 - 1000 = 3000. The acquisition amount is the disposal
                    // from column 12.
                    inventarBewegung_Zugang.StWert = Convert.ToString(Anlagenstamm.StWertWjBeg - inventarentwicklung_Zugang.Afa_Zugang);
                    inventarBewegung_Zugang.AhkBetrag = inventarentwicklung_Zugang.Akhk_Abgang.ToString();

                    if (inventarentwicklung_Zugang.Akhk_Abgang != 0) //kann ja auch mal Null sein
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                        // Counts only the disposals that were stored.
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }
                }
                catch (Exception e1)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
            #endregion Abgang
        }

        /// <summary>
        /// For each asset found in the Spiegel, adds the master row and development row that
        /// AnlagenbuchhaltungStamm has not added, and adds a year-end depreciation
        /// movement. Parsing, filtering and the Spiegel values follow AnlagenbuchhaltungStamm.
        /// </summary>
        private void Anlagenbuchhaltung_Bewegung(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren
                                                 , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            #region Bewegung
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                string[] Values;

                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                string KontenInventarnummer = string.Empty;
                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    // The account conversion is the same as in AnlagenbuchhaltungStamm.
                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }
                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Anlagenstamm.Inventarnummer;
                    }

                    // Only assets found in the Spiegel get a depreciation movement.
                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }

                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung + " " + Values[position].Replace("\"", "");
                    }

                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        if (Double.TryParse(Values[position].Replace("\"", ""), out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Same Spiegel scan and column indexes as in AnlagenbuchhaltungStamm.
                    foreach (var line2 in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (KontenInventarnummer == WgIdNormalisieren(line2.Split(';').ElementAt(2).Replace("\"", "")))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                if (inventarentwicklung.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung.Buchwert_Afa = inventarentwicklung.Afa_Zugang;

                                Anlagenstamm.StWertWjBeg = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(19).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;
                                Anlagenstamm.StWertWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(21).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // The same zeroing rules as in AnlagenbuchhaltungStamm apply for additions,
                    // disposals and a zero opening value.
                    if (inventarentwicklung.Akhk_Zugang > 0)
                    {
                        Anlagenstamm.AKHKBeginnWj = 0;
                        Anlagenstamm.StWertWjBeg = 0;
                    }

                    if (inventarentwicklung.Akhk_Abgang > 0)
                    {
                        Anlagenstamm.AKHKEndeWj = 0;
                        Anlagenstamm.StWertWjEnd = 0;
                    }

                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        Anlagenstamm.NAfaVj = 0; // hat im Subversion geklappt
                    }
                    #endregion

                    Anlagenstamm.Restwert = 1;
                    Anlagenstamm.UebDegLin = "1";
                    Anlagenstamm.WirkGlAfaBetrag = "1";
                    Anlagenstamm.Rundung = "1";
                    Anlagenstamm.UstObjekt = "1";

                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung.Buchungskreis = 0;
                    inventarentwicklung.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung.GesNd = Anlagenstamm.NutzungsdauerMonate;
                    inventarentwicklung.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung.Akhk_EndeWj = Anlagenstamm.AKHKEndeWj;
                    inventarentwicklung.Buchwert_Zugang = inventarentwicklung.Akhk_Zugang;
                    inventarentwicklung.Buchwert_Abgang = inventarentwicklung.Akhk_Abgang;
                    inventarentwicklung.Buchwert_Zuschreibung = inventarentwicklung.Akhk_Zuschreibung;
                    inventarentwicklung.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                    inventarentwicklung.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;

                    inventarentwicklung.Afa_BeginnDatum = Anlagenstamm.Afa_BeginnDatum;
                    inventarentwicklung.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung.Afa_EndeWj = Anlagenstamm.NAfaWjEnd;
                    inventarentwicklung.Afa_Art = Anlagenstamm.Afa_Art;
                    inventarentwicklung.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    // These rows are only added when AnlagenbuchhaltungStamm has not added them
                    // for the same asset.
                    if (!thirdPartyProvidersImport.ListeInventarstamm.Any(w => w.Inventarnummer == Anlagenstamm.Inventarnummer))
                    {
                        thirdPartyProvidersImport.ListeInventarstamm.Add(Anlagenstamm);
                    }
                    if (!thirdPartyProvidersImport.ListeInventarEntwicklung.Any(e => e.Inventarnummer == inventarentwicklung.Inventarnummer))
                    {
                        thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung);
                    }

                    // NAfa is set to the year-end total here and replaced further down by this
                    // year's depreciation from column 15, which is the value stored. Bmgl is the
                    // opening acquisition value, and BmglRestNd is the useful life in months.
                    inventarBewegung.NAfa = Anlagenstamm.NAfaWjEnd;
                    inventarBewegung.Bmgl = Anlagenstamm.AKHKBeginnWj.ToString();
                    inventarBewegung.BmglRestNd = Anlagenstamm.NutzungsdauerMonate.ToString();
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = Anlagenstamm.WgId;
                    inventarBewegung.BewegKey = "1";
                    // Movement 7000 with the text Normal-Afa is dated at the fiscal-year end. It
                    // is stored for every kept asset, even when the year's depreciation is 0.
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "7000";
                    inventarBewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = string.Empty;
                    inventarBewegung.AhkBetrag = string.Empty;
                    inventarBewegung.NAfa = inventarentwicklung.Afa_Zugang;

                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception e1)
                {
                    // OK skips this asset, and Cancel ends only this reader.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
            #endregion Bewegung
        }

        /// <summary>
        /// Adds one year-end summary movement, 8000 with the text Summe, for each asset found in
        /// the Spiegel. Parsing, filtering and the Spiegel values are the same as in
        /// AnlagenbuchhaltungStamm, and only the movement is stored.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren
                                                     , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            #region Bewegung
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                string[] Values;

                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                string KontenInventarnummer = string.Empty;
                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    // The account is converted as in the other asset readers, although only the
                    // movement is kept here.
                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test),faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }
                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Anlagenstamm.Inventarnummer;
                    }

                    // Assets missing from the Spiegel get no summary.
                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }
                    
                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung + " " + Values[position].Replace("\"", "");
                    }

                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        if (Double.TryParse(Values[position].Replace("\"", ""),out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Same Spiegel scan as in AnlagenbuchhaltungStamm.
                    foreach (var line2 in listeOriginalAnlagenSpiegel)
                    {
                        try
                        {
                            if (KontenInventarnummer == WgIdNormalisieren(line2.Split(';').ElementAt(2).Replace("\"", "")))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                if (inventarentwicklung.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung.Buchwert_Afa = inventarentwicklung.Afa_Zugang;

                                Anlagenstamm.StWertWjBeg = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(19).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;
                                Anlagenstamm.StWertWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(21).Replace("\"", ""), culture), 2);
                                inventarentwicklung.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                                inventarentwicklung.Buchwert_Afa = inventarentwicklung.Afa_Zugang;
                                break;
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // The zeroing rules are the same as in AnlagenbuchhaltungStamm.
                    if (inventarentwicklung.Akhk_Zugang>0)
                    {
                        Anlagenstamm.AKHKBeginnWj = 0;
                        Anlagenstamm.StWertWjBeg = 0;
                    }

                    if (inventarentwicklung.Akhk_Abgang > 0)
                    {
                        Anlagenstamm.AKHKEndeWj = 0;
                        Anlagenstamm.StWertWjEnd = 0;
                    }

                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        Anlagenstamm.NAfaVj = 0; // hat im Subversion geklappt
                    }
                    #endregion

                    /// Entwicklung des Anlagevermögens
                    inventarBewegung.BewegArtNr = "8000";
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    // StWert is the opening book value, but 0 when there is no opening acquisition
                    // value or when the asset had a disposal. An opening book value of 4000 with a
                    // disposal therefore gives StWert 0.
                    inventarBewegung.StWert = Anlagenstamm.StWertWjBeg.ToString();
                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    // AhkBetrag is the acquisition value at year end, already zero after a
                    // disposal, and NAfa is the year-end total from column 18.
                    inventarBewegung.AhkBetrag = Anlagenstamm.AKHKEndeWj.ToString();
                    inventarBewegung.NAfa = Anlagenstamm.NAfaWjEnd;
                    inventarBewegung.SAfa = 0;
                    if (inventarentwicklung.Akhk_Abgang != 0)
                    {
                        inventarBewegung.StWert = "0";
                    }

                    inventarBewegung.FoerderErst = string.Empty;
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = Anlagenstamm.WgId;
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = inventarBewegung.BewegArtNr;
                    inventarBewegung.BewegArtText = inventarBewegung.BewegArtText;
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";

                    // Stored for every kept asset, with no test for zero.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception e1)
                {
                    // OK skips this asset, and Cancel ends only this reader.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
            #endregion Bewegung
        }

        /// <summary>
        /// Builds the same master, development and opening-movement records as
        /// AnlagenbuchhaltungStamm. It adds to DictAnlExist without creating it, so the dictionary
        /// must already exist. Unlike AnlagenbuchhaltungStamm, it stores this year's depreciation
        /// as NAfaWjEnd instead of the year-end total.
        /// </summary>
        private void Anlagenbuchhaltung_Stamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren
                                              , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Values is shared by both loops and reassigned for each line.
            string[] Values;
            // 1 Dict_Anlagenspiegel - zum Abgleich des Anfangsbestands
            foreach (var lineSpiegel in listeOriginalAnlagenEntwicklung.Skip(1))
            {
                #region den Spiegel einlesen
                try
                {
                    StringReader strSpiegel = new StringReader(lineSpiegel);
                    TextFieldParser parsSpiegel = new TextFieldParser(strSpiegel)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = parsSpiegel.ReadFields();
                    parsSpiegel.Dispose();
                    strSpiegel.Dispose();
                    strSpiegel = null;
                }
                catch (Exception)
                {
                    StringReader strSpiegel = new StringReader(lineSpiegel);

                    TextFieldParser parsSpiegel = new TextFieldParser(strSpiegel)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = parsSpiegel.ReadFields();
                    parsSpiegel.Dispose();
                    strSpiegel.Dispose();
                    strSpiegel = null;
                }
                #endregion

                string Inventarnummer = string.Empty;
                
                long double_result;
                // Normalises inventory numbers the same way as AnlagenbuchhaltungStamm and adds
                // only new keys.
                if (long.TryParse(Values[2].Replace("\"", ""), out double_result))
                {
                    Inventarnummer = double_result.ToString();
                }
                else
                {
                    Inventarnummer = Values[2].Replace("\"", "").Replace(" ", string.Empty);
                }

                if (!DictAnlExist.ContainsKey(Inventarnummer))
                {
                    DictAnlExist.Add(Inventarnummer, 0);
                }

            }

            // 2 Anlagenstamm
            foreach (var line in listeOriginalAnlagenInventarStamm.Skip(1))
            {
                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung_Zugang = new Inventarentwicklung();
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();
                string KontenInventarnummer = string.Empty;
                #region den SpiegelStamm einlesen
                try
                {
                    StringReader str = new StringReader(line);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(line);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    int position;

                    // The conversion of the FIBU account and the inventory filter match
                    // AnlagenbuchhaltungStamm.
                    if (DictAnlStamm.TryGetValue("FIBU-Konto", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 tryResult))
                        {
                            Int64 test = tryResult;
                            Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(test), faktoren.KrWechselAktiv));
                            long astr = Anlagenstamm.FibuKonto;
                            string[] kontoTeile = astr.ToString().Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                            }
                            Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto), faktoren);
                        }
                    }
                    else
                    {
                        continue;
                    }

                    Anlagenstamm.Buchungskreis = 0;

                    if (DictAnlStamm.TryGetValue("Inventarnummer", out position))
                    {
                        if (Int64.TryParse(Values[position].Replace("\"", ""), out Int64 result))
                        {
                            Anlagenstamm.Inventarnummer = result.ToString();
                        }
                        else
                        {
                            Anlagenstamm.Inventarnummer = Values[position].Replace("\"", "").Replace(" ", string.Empty);
                        }

                        Anlagenstamm.WgId = Anlagenstamm.Inventarnummer;
                        KontenInventarnummer = Values[position].Replace("\"", "");
                    }

                    if (!DictAnlExist.ContainsKey(Anlagenstamm.Inventarnummer))
                    {
                        continue;
                    }
                    
                    if (DictAnlStamm.TryGetValue("Bezeichnung1", out position))
                    {
                        Anlagenstamm.InventarBezeichnung = Values[position].Replace("\"", "");
                    }
                    if (DictAnlStamm.TryGetValue("Bezeichnung2", out position)
                        && !string.IsNullOrEmpty(Values[position].Replace("\"", "")))
                    {
                        Anlagenstamm.InventarBezeichnung = Anlagenstamm.InventarBezeichnung 
                                                           + " " 
                                                           + Values[position].Replace("\"", "");
                    }

                    // Afa_Art is mapped as in the other asset readers.
                    if (DictAnlStamm.TryGetValue("AfA-Art", out position))
                    {
                        Anlagenstamm.Afa_Art = Values[position].Replace("\"", "");

                        if (string.IsNullOrEmpty(Anlagenstamm.Afa_Art))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("0"))
                        {
                            Anlagenstamm.Afa_Art = "1";
                            Anlagenstamm.Afa_ArtText = "Linear";
                        }
                        else if (Anlagenstamm.Afa_Art.Equals("3"))
                        {
                            Anlagenstamm.Afa_Art = "80";
                            Anlagenstamm.Afa_ArtText = "keine Afa";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Kennzeichen", out position)) //GWG?
                    {
                        if (Values[position].Replace("\"", "").Equals("2"))
                        {
                            Anlagenstamm.Afa_Art = "4"; //GWG
                            Anlagenstamm.Afa_ArtText = "GWG";
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Anschaffungsdatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.AKHKDatum = Values[position].Replace("\"", "").Replace("-", ".");
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Inbetriebnahmedatum", out position))
                    {
                        if (DateTime.TryParse(Values[position].Replace("\"", ""), out DateTime tryResult))
                        {
                            Anlagenstamm.Afa_BeginnDatum = tryResult.ToShortDateString();
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (DictAnlStamm.TryGetValue("Nutzungsdauer", out position))
                    {
                        if (Int32.TryParse(Values[position].Replace("\"", ""), out int i))
                        {
                            Anlagenstamm.NutzungsdauerMonate = i * 12;
                        }
                    }

                    double double_result;
                    if (DictAnlStamm.TryGetValue("Anschaffungswert", out position))
                    {
                        if (Double.TryParse(Values[position].Replace("\"", ""), out double_result))
                        {
                            Anlagenstamm.AKHKEndeWj = Math.Round(Convert.ToDouble(Values[position].Replace("\"", ""), culture), 2);
                        }
                    }

                    #region nur aus dem InvEntwickl die Summen nehmen um zu überprüfen
                    double NAfaErgebnis = 0;
                    // Same first-match scan over the Spiegel lines.
                    foreach (var line2 in listeOriginalAnlagenEntwicklung)
                    {
                        try
                        {
                            if (KontenInventarnummer == line2.Split(';').ElementAt(2).Replace("\"", ""))
                            {
                                Anlagenstamm.AKHKBeginnWj = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(8).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(11).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Akhk_Abgang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(12).Replace("\"", ""), culture), 2);
                                inventarentwicklung_Zugang.Afa_Zugang = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);
                                if (inventarentwicklung_Zugang.Afa_Zugang == 0)
                                {
                                    Anlagenstamm.Afa_Art = "80";
                                    Anlagenstamm.Afa_ArtText = "keine Afa";
                                }

                                NAfaErgebnis = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(15).Replace("\"", ""), culture), 2);

                                Anlagenstamm.NAfaWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(18).Replace("\"", ""), culture), 2);
                                // NAfaVj is computed from column 18 minus column 15 before
                                // NAfaWjEnd is replaced by column 15. 3000 and 1000 give NAfaVj
                                // 2000 and NAfaWjEnd 1000.
                                Anlagenstamm.NAfaVj = Math.Round((Anlagenstamm.NAfaWjEnd - NAfaErgebnis), 2);
                                inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;

                                Anlagenstamm.NAfaWjEnd = inventarentwicklung_Zugang.Afa_Zugang; // hat im Subversion geklappt

                                Anlagenstamm.StWertWjBeg = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(19).Replace("\"", ""), culture), 2);
                                Anlagenstamm.StWertWjEnd = Math.Round(Convert.ToDouble(line2.Split(';').ElementAt(21).Replace("\"", ""), culture), 2);
                                break;
                            }
                        }
                        catch (Exception e1)
                        {
                            MessageBox.Show(e1.Message + line2.Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // The zeroing rules are the same as in AnlagenbuchhaltungStamm.
                    if (inventarentwicklung_Zugang.Akhk_Zugang > 0)
                    {
                        Anlagenstamm.AKHKBeginnWj = 0;

                        Anlagenstamm.StWertWjBeg = 0;
                    }

                    if (inventarentwicklung_Zugang.Akhk_Abgang > 0)
                    {
                        Anlagenstamm.AKHKEndeWj = 0;
                        Anlagenstamm.StWertWjEnd = 0;
                    }

                    if (Anlagenstamm.AKHKBeginnWj == 0)
                    {
                        Anlagenstamm.NAfaVj = 0; // hat im Subversion geklappt
                    }
                    #endregion

                    Anlagenstamm.Restwert = 1;
                    Anlagenstamm.UebDegLin = "1";
                    Anlagenstamm.WirkGlAfaBetrag = "1";
                    Anlagenstamm.Rundung = "1";
                    Anlagenstamm.UstObjekt = "1";


                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung_Zugang.Buchungskreis = 0;
                    inventarentwicklung_Zugang.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung_Zugang.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung_Zugang.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung_Zugang.GesNd = Anlagenstamm.NutzungsdauerMonate;
                    inventarentwicklung_Zugang.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung_Zugang.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung_Zugang.Akhk_EndeWj = Anlagenstamm.AKHKEndeWj;
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Akhk_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Abgang = inventarentwicklung_Zugang.Akhk_Abgang;
                    inventarentwicklung_Zugang.Buchwert_Zuschreibung = inventarentwicklung_Zugang.Akhk_Zuschreibung;
                    inventarentwicklung_Zugang.Buchwert_EndeWj = Anlagenstamm.StWertWjEnd;
                    inventarentwicklung_Zugang.Buchwert_BeginnWj = Anlagenstamm.StWertWjBeg;

                    inventarentwicklung_Zugang.Afa_BeginnDatum = Anlagenstamm.Afa_BeginnDatum;
                    inventarentwicklung_Zugang.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung_Zugang.Afa_EndeWj = Anlagenstamm.NAfaWjEnd;
                    inventarentwicklung_Zugang.Afa_Art = Anlagenstamm.Afa_Art;
                    inventarentwicklung_Zugang.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    // Master and development rows are added for every kept asset.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(Anlagenstamm);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung_Zugang);

                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Anlagenstamm.WgId;
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung_Zugang.BewegArtNr = "100";
                    inventarBewegung_Zugang.BewegArtText = "\"Vortrag\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "i";
                    inventarBewegung_Zugang.StWert = Anlagenstamm.StWertWjBeg.ToString();
                    inventarBewegung_Zugang.AhkBetrag = Anlagenstamm.AKHKBeginnWj.ToString();
                    inventarBewegung_Zugang.NAfa = Anlagenstamm.NAfaVj;

                    // The opening movement is stored only when the opening acquisition value is
                    // not zero.
                    if (Convert.ToDouble(inventarBewegung_Zugang.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                    }
                }
                catch (Exception e1)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + Anlagenstamm.Inventarnummer + Environment.NewLine
                                  + "Bezeichnung: " + Anlagenstamm.InventarBezeichnung + Environment.NewLine
                                  + "OK = Nächster Datensatz" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine
                                  + Environment.NewLine
                                  + "Meldung: " + Environment.NewLine + e1.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:

                            continue;
                        case DialogResult.Cancel:

                            return;
                        default:
                            continue;
                    }
                }
            }
        }

        /// <summary>
        /// Reads a development file at fixed column positions, without the index dictionaries, and
        /// adds one year-end depreciation movement per data line. The loop starts at index 1, so
        /// the header is skipped. An error shows a plain message and the next line follows, with no
        /// Cancel.
        /// </summary>
        private void Anlagenbuchhaltung_BewegungNeu(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren
                                                    , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");


            for (int i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++)
            {
                string[] Values;
                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung_Zugang = new Inventarentwicklung();
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();

                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    Anlagenstamm.Buchungskreis = 0;
                    // Column 0 serves as WgId and as inventory number, column 1 as the name, and
                    // column 2 as the old account, which must be an integer.
                    Anlagenstamm.WgId = Values[0].Replace("\"", "");
                    Anlagenstamm.Inventarnummer = Values[0].Replace("\"", "");
                    Anlagenstamm.InventarBezeichnung = Values[1].Replace("\"", "");
                    Int64 ibastr1 = Convert.ToInt64(Values[2].Replace("\"", ""));
                    Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(ibastr1),faktoren.KrWechselAktiv));

                    string[] kontoTeile = Anlagenstamm.FibuKonto.ToString().Split('.');
                    if (kontoTeile.Length > 1)
                    {
                        Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                    }
                    Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto),faktoren);

                    // Column 3 is read as six characters: the first two go to monat, the next two
                    // to tag and the last two to jahr. A shorter value throws.
                    string monat = Values[3].Replace("\"", "").Substring(0, 2);
                    string tag = Values[3].Replace("\"", "").Substring(2, 2);
                    string jahr = Values[3].Replace("\"", "").Substring(4, 2);
                    // The century depends on the two characters at index 8 of Wj_Ende: a jahr
                    // greater than them gets 19, and any other jahr gets 20.
                    if (Convert.ToInt64(jahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2)))
                    {
                        Anlagenstamm.AKHKDatum = monat + "." + tag + ".19" + jahr;
                    }
                    else
                    {
                        Anlagenstamm.AKHKDatum = monat + "." + tag + ".20" + jahr;
                    }

                    // Column 6 goes to AKHKBeginnWj, 16 to AKHKEndeWj, 12 to NAfaWjEnd, 5 to
                    // StWertWjBeg, 19 to the useful life and 17 to Afa_Art. Amounts use en-US
                    // rules.
                    Anlagenstamm.AKHKBeginnWj = Convert.ToDouble(Values[6].Replace("\"", ""), culture);
                    double akhkabgang = Convert.ToDouble(Values[7].Replace("\"", ""), culture);
                    double afaabgang = Convert.ToDouble(Values[8].Replace("\"", ""), culture);
                    double AnschaffungswertBeginn = Convert.ToDouble(Values[5].Replace("\"", ""), culture);
                    double Bewegung = Convert.ToDouble(Values[15].Replace("\"", ""), culture);
                    Anlagenstamm.AKHKEndeWj = Convert.ToDouble(Values[16].Replace("\"", ""), culture);
                    double afaZugang = Convert.ToDouble(Values[11].Replace("\"", ""), culture);
                    Anlagenstamm.NAfaWjEnd = Convert.ToDouble(Values[12].Replace("\"", ""), culture);
                    // NAfaVj is column 12 minus column 11, rounded to cents: 3000 and 1000 give
                    // 2000.
                    Anlagenstamm.NAfaVj = Math.Round(((Anlagenstamm.NAfaWjEnd) - (afaZugang)), 2);
                    Anlagenstamm.Afa_Art = Values[17].Replace("\"", "");
                    // The letter code is replaced one step at a time: L becomes 1, K and X become
                    // 81, D becomes 2 and G becomes 4. Each Replace works on the whole string.
                    Anlagenstamm.Afa_Art = Anlagenstamm.Afa_Art.Replace("L", "1");
                    Anlagenstamm.Afa_Art = Anlagenstamm.Afa_Art.Replace("K", "81");
                    Anlagenstamm.Afa_Art = Anlagenstamm.Afa_Art.Replace("X", "81");
                    Anlagenstamm.Afa_Art = Anlagenstamm.Afa_Art.Replace("D", "2");
                    Anlagenstamm.Afa_Art = Anlagenstamm.Afa_Art.Replace("G", "4");
                    Anlagenstamm.NutzungsdauerMonate = Convert.ToInt32(Values[19].Replace("\"", "")); // Konvertierung Jahr -> Monat erfolgtin der Ausgabestufe!
                    Anlagenstamm.Restwert = 1;
                    Anlagenstamm.StWertWjBeg = Convert.ToDouble(Values[5].Replace("\"", ""), culture);
                    Anlagenstamm.UebDegLin = "1";
                    Anlagenstamm.WirkGlAfaBetrag = "1";
                    Anlagenstamm.Rundung = "1";
                    Anlagenstamm.UstObjekt = "1";

                    /// Entwicklung des Anlagevermögens
                    inventarentwicklung_Zugang.Buchungskreis = 0;
                    // The development row uses column 7 for Akhk_Zugang, 8 for Akhk_Abgang, 9 for
                    // Akhk_UmbuchungPlus, 10 for Buchwert_Zuschreibung and 15 for Buchwert_EndeWj.
                    inventarentwicklung_Zugang.Inventarnummer = Anlagenstamm.Inventarnummer;
                    inventarentwicklung_Zugang.Bezeichnung = Anlagenstamm.InventarBezeichnung;
                    inventarentwicklung_Zugang.FibuKonto = Anlagenstamm.FibuKonto;
                    inventarentwicklung_Zugang.GesNd = Convert.ToInt32(Values[19].Replace("\"", ""));
                    inventarentwicklung_Zugang.GesRestNd = Convert.ToInt32(Values[19].Replace("\"", ""));
                    inventarentwicklung_Zugang.Akhk_Datum = Anlagenstamm.AKHKDatum;
                    inventarentwicklung_Zugang.Akhk_BeginnWj = Anlagenstamm.AKHKBeginnWj;
                    inventarentwicklung_Zugang.Akhk_Zugang = Convert.ToDouble(Values[7].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Akhk_Abgang = Convert.ToDouble(Values[8].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Akhk_EndeWj = Convert.ToDouble(Values[16].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Akhk_UmbuchungPlus = Convert.ToDouble(Values[9].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Afa_Art = Anlagenstamm.Afa_Art;
                    inventarentwicklung_Zugang.Afa_BeginnWj = Anlagenstamm.NAfaVj;
                    inventarentwicklung_Zugang.Afa_Zugang = Convert.ToDouble(Values[11].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Afa_EndeWj = Convert.ToDouble(Values[12].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Buchwert_BeginnWj = Convert.ToDouble(Values[5].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Buchwert_Zuschreibung = Convert.ToDouble(Values[10].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.Buchwert_Zugang = inventarentwicklung_Zugang.Akhk_Zugang;
                    inventarentwicklung_Zugang.Buchwert_Afa = inventarentwicklung_Zugang.Afa_Zugang;
                    inventarentwicklung_Zugang.Buchwert_EndeWj = Convert.ToDouble(Values[15].Replace("\"", ""), culture);
                    inventarentwicklung_Zugang.UstObjekt = "1"; //(0=nicht 1=normal 3=unter 250€)??

                    if (((akhkabgang) > 0) && (inventarentwicklung_Zugang.Buchwert_EndeWj == 1))
                    {
                        Anlagenstamm.Afa_Art = "4"; //GWG
                    }

                    // NAfa ends up as column 11 after its last assignment. BmglRestNd is the raw
                    // value of column 19.
                    inventarBewegung_Zugang.NAfa = Anlagenstamm.NAfaWjEnd;
                    inventarBewegung_Zugang.Bmgl = Anlagenstamm.AKHKBeginnWj.ToString();
                    inventarBewegung_Zugang.BmglRestNd = Anlagenstamm.NutzungsdauerMonate.ToString();
                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Anlagenstamm.WgId;
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegDatum = faktoren.Wj_Ende;
                    // Movement 7000 with the text Normal-Afa is dated at the fiscal-year end and
                    // stored for every line that does not throw.
                    inventarBewegung_Zugang.BewegArtNr = "7000";
                    inventarBewegung_Zugang.BewegArtText = "\"Normal-Afa\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "i"; //"e" = planmäßige AfA 
                    inventarBewegung_Zugang.StWert = string.Empty;
                    inventarBewegung_Zugang.AhkBetrag = string.Empty;
                    inventarBewegung_Zugang.NAfa = inventarentwicklung_Zugang.Afa_Zugang;

                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                }
                catch (Exception e1)
                {
                    MessageBox.Show(e1.Message, "ANL Bewegung");
                }
            }


        }

        /// <summary>
        /// Adds an addition movement, 1300 with the text Teilzugang, dated at the fiscal-year
        /// start. Only development lines whose column 6 is 0 get one. Column 7 is the amount and
        /// column 12 the depreciation, and the old account from column 2 is mapped and then
        /// extended by KontoNummernErweitern.
        /// </summary>
        private void Anlagenbuchhaltung_Zugang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren
                                               , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            for (int i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++)
            {
                string[] Values;
                InventarBewegung inventarBewegung_Zugang = new InventarBewegung();

                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    inventarBewegung_Zugang.Buchungskreis = 0;
                    inventarBewegung_Zugang.WgId = Values[0].Replace("\"", "");
                    inventarBewegung_Zugang.BewegKey = "1";
                    inventarBewegung_Zugang.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung_Zugang.BewegArtNr = "1300"; //1300  1310 Zugang durch IFB  1320 Zugang Umbuchung
                    inventarBewegung_Zugang.BewegArtText = "\"Teilzugang\"";
                    inventarBewegung_Zugang.IntNrBeweg = "1";
                    inventarBewegung_Zugang.KzIntExt = "i";//"e" = planmäßige AfA 
                    inventarBewegung_Zugang.StWert = "0";
                    inventarBewegung_Zugang.AhkBetrag = Convert.ToDouble(Values[7].Replace("\"", ""), culture).ToString();
                    inventarBewegung_Zugang.NAfa = Convert.ToDouble(Values[12].Replace("\"", ""), culture);
                    Int64 ibastr1 = Convert.ToInt64(Values[2].Replace("\"", ""));
                    // Any part after a dot in the mapped account is dropped before the numbers are
                    // extended.
                    inventarBewegung_Zugang.KontoNrNeu = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(ibastr1), faktoren.KrWechselAktiv));
                    string[] kontoTeile = inventarBewegung_Zugang.KontoNrNeu.ToString().Split('.');
                    if (kontoTeile.Length > 1)
                    {
                        inventarBewegung_Zugang.KontoNrNeu = Convert.ToInt64(kontoTeile[0]);
                    }
                    inventarBewegung_Zugang.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarBewegung_Zugang.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                    // Column 6 is the value that Anlagenbuchhaltung_BewegungNeu reads as
                    // AKHKBeginnWj. A non-zero value there means no movement and no count.
                    if (Convert.ToDouble(Values[6].Replace("\"", ""), culture) == 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung_Zugang);
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                    }
                }
                catch (Exception e1)
                {
                    // Errors show a message, and the next line is read.
                    MessageBox.Show(e1.Message);
                }
            }
        }

        /// <summary>
        /// Adds a full-disposal movement, 4100 with the text Vollabgang, dated at the fiscal-year
        /// end, for each development line whose column 8 is not zero. Column 7 is the acquisition
        /// amount and column 13 the depreciation, and the mapped account and name are copied onto
        /// the movement.
        /// </summary>
        private void Anlagenbuchhaltung_Abgang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren
                                               , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            for (int i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++)
            {
                string[] Values;
                Wirtschaftsgut Anlagenstamm = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarBewegung = new InventarBewegung();

                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    Anlagenstamm.Buchungskreis = 0;
                    Anlagenstamm.WgId = Values[0].Replace("\"", "");
                    Anlagenstamm.Inventarnummer = Values[0].Replace("\"", "");
                    Anlagenstamm.InventarBezeichnung = Values[1].Replace("\"", "");
                    Int64 ibastr1 = Convert.ToInt64(Values[2].Replace("\"", ""));
                    Anlagenstamm.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(ibastr1), faktoren.KrWechselAktiv));
                    string[] kontoTeile = Anlagenstamm.FibuKonto.ToString().Split('.');
                    if (kontoTeile.Length > 1)
                    {
                        Anlagenstamm.FibuKonto = Convert.ToInt64(kontoTeile[0]);
                    }
                    Anlagenstamm.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Anlagenstamm.FibuKonto),faktoren);

                    // The date in column 3 is split and given a century exactly as in
                    // Anlagenbuchhaltung_BewegungNeu.
                    string monat = Values[3].Replace("\"", "").Substring(0, 2);
                    string tag = Values[3].Replace("\"", "").Substring(2, 2);
                    string jahr = Values[3].Replace("\"", "").Substring(4, 2);
                    if (Convert.ToInt64(jahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2)))
                    {
                        Anlagenstamm.AKHKDatum = monat + "." + tag + ".19" + jahr;
                    }
                    else
                    {
                        Anlagenstamm.AKHKDatum = monat + "." + tag + ".20" + jahr;
                    }

                    Anlagenstamm.AKHKBeginnWj = Convert.ToDouble(Values[6].Replace("\"", ""), culture);
                    double akhkabgang = Convert.ToDouble(Values[7].Replace("\"", ""), culture);
                    double afaabgang = Convert.ToDouble(Values[8].Replace("\"", ""), culture);
                    double AnschaffungswertBeginn = Convert.ToDouble(Values[5].Replace("\"", ""), culture);
                    double Bewegung = Convert.ToDouble(Values[15].Replace("\"", ""), culture);
                    Anlagenstamm.AKHKEndeWj = Convert.ToDouble(Values[16].Replace("\"", ""), culture);
                    double afaZugang = Convert.ToDouble(Values[11].Replace("\"", ""), culture);
                    Anlagenstamm.NAfaWjEnd = Convert.ToDouble(Values[13].Replace("\"", ""), culture);
                    // NAfaVj is column 13 minus column 11. A negative result is replaced by column
                    // 5 plus column 11: with column 13 at 500 and column 11 at 800, the -300
                    // becomes column 5 plus 800.
                    Anlagenstamm.NAfaVj = Math.Round(((Anlagenstamm.NAfaWjEnd) - (afaZugang)), 2);
                    if (Anlagenstamm.NAfaVj < 0)
                    {
                        Anlagenstamm.NAfaVj = Math.Round((AnschaffungswertBeginn + afaZugang), 2);
                    }

                    /// Entwicklung des Anlagevermögens
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = Values[0].Replace("\"", "");
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarBewegung.BewegArtNr = "4100"; //4000 plan.Abgang  4010 Schadensabgang... 
                    inventarBewegung.BewegArtText = "\"Vollabgang\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";//"e" = planmäßige AfA 
                    inventarBewegung.StWert = "0";
                    inventarBewegung.AhkBetrag = Convert.ToDouble(Values[7].Replace("\"", ""), culture).ToString();
                    inventarBewegung.NAfa = Convert.ToDouble(Values[13].Replace("\"", ""), culture);
                    inventarBewegung.KontoNrNeu = Anlagenstamm.FibuKonto;
                    inventarBewegung.BuchTxt = Anlagenstamm.InventarBezeichnung;

                    // afaabgang is column 8, so a line with 0 there produces nothing and adds
                    // nothing to Anzahl_Inventar_Abgang.
                    if (afaabgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }
                }
                catch (Exception e1)
                {
                    // Errors show a message, and the next line is read.
                    MessageBox.Show(e1.Message);
                }
            }
        }

        /// <summary>
        /// Adds a summary movement, 8000 with the text Summe, for every development line, dated at
        /// the fiscal-year start. Column 5 is the book value, column 6 the acquisition amount and
        /// column 12 the depreciation, with no test for zero.
        /// </summary>
        private void Anlagenbuchhaltung_Bewegung_Summe(List<string> listeOriginalAnlagenEntwicklung,Faktoren faktoren
                                                       , Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++)
            {
                string[] Values;
                InventarBewegung inventarBewegung = new InventarBewegung();

                #region den InventarStamm einlesen
                try
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = true
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                catch (Exception)
                {
                    StringReader str = new StringReader(listeOriginalAnlagenEntwicklung[i]);

                    TextFieldParser pars = new TextFieldParser(str)
                    {
                        Delimiters = new string[] { ";" },
                        TextFieldType = FieldType.Delimited,
                        HasFieldsEnclosedInQuotes = false
                    };
                    Values = pars.ReadFields();
                    pars.Dispose();
                    str.Dispose();
                    str = null;
                }
                #endregion

                try
                {
                    inventarBewegung.Buchungskreis = 0;
                    inventarBewegung.WgId = Values[0].Replace("\"", "");
                    inventarBewegung.BewegKey = "1";
                    inventarBewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarBewegung.BewegArtNr = "8000"; 
                    inventarBewegung.BewegArtText = "\"Summe\"";
                    inventarBewegung.IntNrBeweg = "1";
                    inventarBewegung.KzIntExt = "i";
                    inventarBewegung.StWert = Convert.ToDouble(Values[5].Replace("\"", ""), culture).ToString();
                    inventarBewegung.AhkBetrag = Convert.ToDouble(Values[6].Replace("\"", ""), culture).ToString();
                    inventarBewegung.NAfa = Convert.ToDouble(Values[12].Replace("\"", ""), culture);
                    Int64 ibastr1 = Convert.ToInt64(Values[2].Replace("\"", ""));
                    inventarBewegung.KontoNrNeu = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(ibastr1), faktoren.KrWechselAktiv));
                    string[] kontoTeile = inventarBewegung.KontoNrNeu.ToString().Split('.');
                    if (kontoTeile.Length > 1)
                    {
                        inventarBewegung.KontoNrNeu = Convert.ToInt64(kontoTeile[0]);
                    }
                    // KontoNummernErweitern gets the mapped account together with KrWechselAktiv
                    // and Multiplikator_Sachkonten.
                    inventarBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarBewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarBewegung);
                }
                catch (Exception e1)
                {
                    MessageBox.Show(e1.Message);
                }
            }
        }

        /// <summary>
        /// Defaults to Windows code page 1252. Every file this class reads uses this encoding, so
        /// an export in another encoding needs it set before MandantenstammAusWirtschaftsjahr or
        /// DatenEinlesen runs.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    }
}
