/*
 * Reads a folder of tab- or semicolon-separated text exports and fills the converter's lists: G/L,
 * customer and vendor master data, period balances, opening-balance postings and bookings. It also
 * decides whether a folder holds such an export and reads the client name from an index.xml file.
 * DatenEinlesen sorts every file by substrings of its name and loads the balance lists as raw
 * lines. It then calls the other steps in a fixed order: the line-item scan, the three master-data
 * readers, the three balance builders and finally the bookings. Earlier steps hand data to later
 * ones through three dictionaries on the instance, which this class never clears, and through
 * kontenrahmen.dictSkipkonten, which the line-item scan rebuilds. Most readers split a line with
 * tab and quotes, retry with tab without quotes when that throws, and switch to semicolons when
 * only one field results; the booking reader skips the unquoted retry.
 */
using System;
using System.IO;
using System.Xml;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The name of the third party provider is based on the class name
    /// </summary>
    public class Sap2: IThirdPartyProvider
    {
        /// <summary>
        /// Only the balance-list files (txw_bbacc, txw_bbcus, txw_bbven) are read with this
        /// encoding. The master-data and line-item files are always opened as UTF-8, whatever this
        /// property holds.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.UTF8;
        /// <summary>
        /// Maps a converted account number to its short name. For customers and vendors the key
        /// includes the prefix. Sachkonten, Debitoren and Kreditoren fill it, and the three Salden
        /// methods read it to label balances, so the master data must be read first. It is never
        /// cleared, so entries remain on the instance across calls.
        /// </summary>
        Dictionary<string, string> dictKontenbeschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Holds the G/L account numbers found in the G/L balance list, with leading zeros removed,
        /// as both key and value. Sachkonten imports only accounts listed here, so the balance list
        /// must be scanned before Sachkonten runs.
        /// </summary>
        Dictionary<string, string> dictKontenEinzeln = new Dictionary<string, string>();
        /// <summary>
        /// Maps a customer or vendor number from the line items to its collective account.
        /// Verdichtungskonten fills it, so it must run before Debitoren and Kreditoren. The first
        /// mapping seen for a number wins.
        /// </summary>
        Dictionary<string, string> dictVerdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Every member from here to NameDerKlasse returns a constant. None of them reads the
        /// fields or the imported files, so the answers are the same before, during and after an
        /// import.
        /// </summary>
        public int CbxAufbereitung { get { return 0; } }
        public bool CbxDokumentenablageVisible { get { return false; } }

        public bool ChkAnlagEnabled { get { return false; } }
        public bool ChkAnlagChecked { get { return false; } }

        public bool ChkBuchungenEnabled { get { return true; } }
        public bool ChkBuchungenChecked { get { return true; } }

        public bool ChkDebitorenEnabled { get { return true; } }
        public bool ChkDebitorenChecked { get { return true; } }

        public bool ChkFinanzbuchhaltungEnabled { get { return true; } }
        public bool ChkFinanzbuchhaltungChecked { get { return true; } }

        public bool ChkKreditorenEnabled { get { return true; } }
        public bool ChkKreditorenChecked { get { return true; } }

        public bool ChkLohnbuchhaltungEnabled { get { return false; } }
        public bool ChkLohnbuchhaltungChecked { get { return false; } }

        /// <summary>
        /// This is the only pair in the list whose Enabled and Checked values differ: the client
        /// option reports checked while it is disabled.
        /// </summary>
        public bool ChkMandantEnabled { get { return false; } }
        public bool ChkMandantChecked { get { return true; } }

        public bool ChkOpListenEnabled { get { return false; } }
        public bool ChkOpListenChecked { get { return false; } }

        public bool ChkSachkontenEnabled { get { return true; } }
        public bool ChkSachkontenChecked { get { return true; } }

        public bool ChkSaldenListenEnabled { get { return true; } }
        public bool ChkSaldenListenChecked { get { return true; } }

        public bool LblEinstellungDokumenteVisible { get { return false; } }

        /// <summary>
        /// Neither value is read by this class. The prefixes that the master-data and balance
        /// methods put before customer and vendor numbers come from faktoren.PraefixDebitor and
        /// faktoren.PraefixKreditorK.
        /// </summary>
        public bool SkipKontenStandard { get { return false; } }
        public bool PraefixStandard { get { return true; } }

        public string NameDerKlasse
        {
            // This class does not override ToString, so the getter yields the full type name
            // including the namespace. MandantenstammAusWirtschaftsjahr keeps only the part after
            // the last dot as the provider name.
            get { return this.ToString(); }
        }

        #region IThirdPartyProvider Members
        #region CanConvert
        /// <summary>
        ///   Determine if the current solution is matching with the import
        ///   Check if both index files are present
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Both markers are compared as lowercase substrings of the file name. The export is
            // accepted only when at least one file contains "txw_glacc" and at least one contains
            // "txw_fi_pos". The variable names do not describe these two markers.
            string indexCustomer = "txw_glacc".ToLower();
            string indexSupplier = "txw_fi_pos".ToLower();
            bool indexCustomerFound = false;
            bool indexSupplierFound = false;
            // FileInfo.Name drops the folder part, so only the last segment of each entry is
            // tested. An entry whose folders contain a marker but whose own name does not counts
            // for nothing, and an empty sequence leaves both flags false.
            foreach (string rootFolder in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(rootFolder);
                if (fi.Name.ToLower().Contains(indexSupplier))
                {
                    indexSupplierFound = true;
                }
                if (fi.Name.ToLower().Contains(indexCustomer))
                {
                    indexCustomerFound = true;
                }
            }
            // The two tests above are separate ifs, not an else-if chain. A single file whose name
            // contains both markers therefore satisfies the check on its own.
            return indexSupplierFound && indexCustomerFound;
        }
        #endregion

        /// <summary>
        /// SetControls compares its argument with the names listed here. A name added to this list
        /// makes SetControls return true for that provider name.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // Add embedded third party providers here. Must be Names from Toolbox ASCII Converter.
            return new List<string>
            {
                "SAP R/3"
            };
        }

        #region SetControls
        /// <summary>
        /// Bestimmung der zu einblendenden Controls
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        public bool SetControls(string ProviderName)
        {
            // Stays false unless a listed name equals ProviderName exactly. The == comparison is
            // ordinal and case-sensitive, so a difference in case, extra spaces or a null argument
            // all give false.
            bool probeAbrechnung = false;
            List<string> EmbeddedProviderNames = EmbeddedProvider();
            foreach (string ProviderNameEmbedded in EmbeddedProviderNames)
            {
                if (ProviderNameEmbedded == ProviderName)
                {
                    probeAbrechnung = true;
                    break;
                }
            }
            return probeAbrechnung;
        }
        #endregion

        #region MandantenstammAusWirtschaftsjahr
        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. When client data cannot be
        /// determined, its Mandantennummer is empty. With manual detection, the checked result
        /// decides the outcome. With any other ErkennungArt value, Result is forced to true and the
        /// index.xml files are read.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt)
        {
            // analyse is used only for the manual check and, when that check fails, for
            // ErrorResult.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liMandantenstamm = new List<Mandantenstamm>();
            FileInfo indexFolder;
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only the exact lowercase text "manuell" selects the manual check. Any other value,
            // including null or a different spelling, sets Result to true and goes straight to
            // reading index.xml.
            if (ErkennungArt == "manuell")
            {
                // After this call the method looks only at mandantenstamm.Result to decide whether
                // index.xml is read or the error branch is taken.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            // When the check fails and ErrorResult is not "OK", control falls through to the final
            // Add. The entry is still returned, with Result false and no number cleared.
            if (mandantenstamm.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // On this path the client number is cleared and the single entry is returned
                    // at once, before any folder is searched for index.xml.
                    mandantenstamm.Mandantennummer = string.Empty;
                    liMandantenstamm.Add(mandantenstamm);
                    return liMandantenstamm;
                }
            }
            else
            {
                List<string> listIndexXml = new List<string>();
                // The list serves only for its count. With no index.xml at all, the reading loop
                // below runs zero times, and the entry is returned with Result true but without
                // name, path or provider.
                listIndexXml = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // More than one index.xml below the chosen folder means several fiscal years were
                // selected. The user must pick a single year, so the method returns an empty
                // client number with Result false.
                if (listIndexXml.Count > 1)
                {
                    MessageBox.Show(
                        string.Concat("Es wurden ", listIndexXml.Count.ToString(), " Jahre gefunden. Bitte wählen sie ein Wirtschaftsjahr aus."),
                        "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    listIndexXml.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    liMandantenstamm.Add(mandantenstamm);
                    return liMandantenstamm;
                }
                // A failure while loading or splitting the XML is shown in a message box and then
                // ignored. The entry is still added below, with the fields set before the failure
                // and Result still true.
                try
                {
                    // The folder is searched a second time. Because more than one match was
                    // rejected above, this loop runs at most once.
                    foreach (string foundIndexXml1 in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        // indexFolder is assigned only inside this loop. Its DirectoryName becomes
                        // PathOriginalFibu further down.
                        indexFolder = new FileInfo(foundIndexXml1);
                        var parentFolder = indexFolder.Directory.Name;

                        var xmlpfad = new List<string>();
                        var doc = new XmlDocument();
                        // XmlDocument.Load throws an XmlException for malformed content, and the
                        // catch below shows its message.
                        doc.Load((foundIndexXml1));
                        // GetElementsByTagName searches all descendants of the root element, so a
                        // DataSupplier element is found at any depth, not only as a direct child
                        // of the root.
                        XmlNodeList elemList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < elemList.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones. For
                            // example, "<Name>A&amp;B</Name><Location>x</Location>" becomes
                            // "<Name>A&amp;B<Name><Location>x<Location>". A "/" inside the name
                            // text is removed as well.
                            xmlpfad.Add(elemList[i].InnerXml.Replace("/", ""));
                        }
                        // If an inner XML has no "<Name>" tag, the split below yields a single
                        // element. Reading element 1 then throws IndexOutOfRangeException, which
                        // the catch shows, and fields set from earlier elements remain.
                        for (int i = 0; i < xmlpfad.Count; i++)
                        {
                            // With the slashes removed, element 1 of the split is the text between
                            // the first "<Name>" and the next tag. In the example above that is
                            // "A&amp;B". If there are several DataSupplier elements, the last one
                            // overwrites the earlier values.
                            string[] noden = xmlpfad[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // InnerXml keeps "&" escaped, so the entity is replaced by the word
                            // "und". "A&amp;B" becomes "AundB".
                            mandantenstamm.Name1 = noden[1].Replace("&amp;","und");
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            // PathOriginalFibu is the folder that holds the matched index.xml.
                            // That may be a subfolder of PathZeitraum rather than PathZeitraum
                            // itself.
                            mandantenstamm.PathOriginalFibu = indexFolder.DirectoryName;
                            // The provider is stored as the last part of the full type name,
                            // "Sap2".
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }

            // Reached after a successful read, after a read that threw, after a search that found
            // nothing, and after a failed manual check whose error result is not "OK". In each
            // case the list returned holds exactly this one entry.
            liMandantenstamm.Add(mandantenstamm);

            return liMandantenstamm;
        }
        #endregion
        #endregion

        /// <summary>
        /// Entry point of an import. It reads faktoren.PathImport, the Chk flags and the prefixes,
        /// fills thirdPartyProvidersImport and sets faktoren.AnzahlBuchungskreise. Problems in a
        /// balance file are shown in a message box and the loop goes on with the next file, while
        /// the master-data and booking steps pass row errors to ErrorResult.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen)
        {
            // Company codes come only from the G/L balance list. All three balance methods loop
            // over this list, so without a G/L balance file no G/L, customer or vendor balances
            // are produced, even when customer and vendor balance files were read.
            List<string> listOriginalBuchungskreise = new List<string>();
            // These lists keep every raw line of their files, header lines included. The balance
            // methods parse them again later and drop the headers by testing column 0 for an
            // integer.
            List<string> listOriginalSaldenlisteSachkonten = new List<string>();
            List<string> listOriginalSaldenlisteDebitoren = new List<string>();
            List<string> listOriginalSaldenlisteKreditoren = new List<string>();

            // Each path stays empty when no matching file is found or its option is off. An empty
            // path makes DatenEinlesen skip the step that would read it.
            string pathSachkonten = string.Empty;
            string pathDebitoren = string.Empty;
            string pathKreditoren = string.Empty;
            string pathBuchungsliste = string.Empty;
            // pathBuchungsmonate is set only when bookings are selected, while pathBuchungsliste
            // is set for every line-item file. The first feeds BuchungenMatching, the second
            // Verdichtungskonten.
            string pathBuchungsmonate = string.Empty;

            // Files are classified by substrings of their lowercase name, in the order of this
            // else-if chain. A name matching an earlier branch never reaches a later one. When
            // several files match one master-data branch, the last one enumerated wins.
            // Balance-list files are appended, so several files of the same kind add up.
            foreach (string I_File in Directory.EnumerateFiles(faktoren.PathImport, "*.*", System.IO.SearchOption.AllDirectories))
            {
                // FileInfo is used only for Name and FullName here, so the file itself is not
                // opened during classification.
                FileInfo fi = new FileInfo(I_File);
                string allfiles = fi.Name.ToLower();                                                   
                // The name is already lowercase, so the mixed-case "txw_cust_e1_eS" test can never
                // match. Any "txw_cust" name is caught by the second test.
                if ((allfiles.Contains("txw_cust_es")) || allfiles.Contains("txw_cust") || allfiles.Contains("txw_cust_e1_eS"))
                {
                    // Files marked "_mt" and Excel copies are excluded. The path is taken only
                    // when customers were selected in the dialog.
                    if (!allfiles.Contains("txw_cust_e1_es_mt") && !allfiles.Contains("xlsx") && faktoren.ChkDebitoren)
                    {
                        // Only the path is stored. Debitoren opens and reads the file after the
                        // whole folder has been classified.
                        pathDebitoren = fi.FullName;
                    }
                }
                else if ((allfiles.Contains("txw_vendor_es")) || allfiles.Contains("txw_vendor"))
                {
                    if (!allfiles.Contains("txw_vendor_es_mt") && !allfiles.Contains("xlsx") && faktoren.ChkKreditoren)
                    {
                        pathKreditoren = fi.FullName;
                    }
                }
                else if ((allfiles.Contains("txw_glacc_es")) || allfiles.Contains("txw_glacc"))
                {
                    if (!allfiles.Contains("txw_glacc_es_mt") && !allfiles.Contains("xlsx") && faktoren.ChkSachkonten)
                    {
                        pathSachkonten = fi.FullName;
                    }
                }
                else if ((allfiles.Contains("txw_bbacc")))
                {
                    // The balance list is read in full here because its lines serve two purposes.
                    // They supply the company codes and account set that Sachkonten needs, and
                    // they are handed to SaldenSachkonten later.
                    if (!allfiles.Contains("txw_bbacc_mt") && !allfiles.Contains("xlsx") && faktoren.ChkSaldenlisten)
                    {
                        string txwBbAcc = fi.FullName;

                        try
                        {
                            // File.ReadAllLines uses this.encoding. If reading fails, the catch
                            // below shows the error and nothing from this file is added to the raw
                            // list.
                            listOriginalSaldenlisteSachkonten.AddRange(File.ReadAllLines(txwBbAcc, this.encoding).ToList());

                            // The first eight lines of each balance-list export are treated as
                            // header and skipped. The index counts over the combined list, so when
                            // a second file is appended, its header lines are parsed like data.
                            // They are dropped only because their first column is not numeric.
                            for (int i = 8; i < listOriginalSaldenlisteSachkonten.Count; i++)
                            {
                                string category = "";
                                string buchungskreis = "";

                                string[] tDataArray;
                                StringReader textStringReader;
                                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                                // Each line is parsed as tab-separated with quoted fields. If
                                // TextFieldParser throws on the quoting, the line is parsed again
                                // with quotes treated as ordinary characters. Any remaining quote
                                // characters are then stripped from every field.
                                try
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteSachkonten[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = true;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    // ReadFields returns null when the reader holds no data, for
                                    // example for an empty line, and such a line is skipped
                                    // without affecting the company codes.
                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        // The null-conditional leaves a null field as null instead
                                        // of throwing, so one missing field does not stop the
                                        // line.
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }
                                catch (Exception e2)
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteSachkonten[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = false;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }

                                // A single field means the line has no tab, so it is parsed again
                                // as a semicolon-separated line. This fallback does not strip
                                // quote characters from the fields.
                                if (tDataArray.Length == 1)
                                {
                                    tDataArray = null;
                                    textStringReader = new StringReader(listOriginalSaldenlisteSachkonten[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { ";" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = true;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;
                                }

                                // Only lines whose first column is an integer count as data.
                                // Columns used: 1 = company code, 2 = fiscal year, 4 = account
                                // number. Converting to Int64 and back removes leading zeros, so
                                // "0000400000" becomes "400000".
                                if (long.TryParse(tDataArray[0], out long bukrs))
                                {
                                    // A non-numeric year or account column throws here. The outer
                                    // catch then shows a message and stops processing this file,
                                    // but the raw lines already added stay in the list for
                                    // SaldenSachkonten.
                                    if (Convert.ToInt64(tDataArray[2]) >= 1)
                                    {
                                        category = Convert.ToInt64(tDataArray[4]).ToString();
                                        buchungskreis = Convert.ToInt64(tDataArray[1]).ToString();

                                        // category is the text of a converted number and so is
                                        // never empty. Every accepted line therefore adds its
                                        // company code, and duplicates are removed after the loop.
                                        if (category != "")
                                        {
                                            listOriginalBuchungskreise.Add(buchungskreis);
                                        }
                                        // The account set lives on the instance and is not cleared
                                        // here, so accounts from an earlier import with the same
                                        // object stay in it and still pass the filter in
                                        // Sachkonten.
                                        if (!dictKontenEinzeln.ContainsKey(category))
                                        {
                                            dictKontenEinzeln.Add(category, category);
                                        }

                                    }
                                }
                            }

                            // Company codes are made distinct and sorted as text, so "1000" comes
                            // before "200". This order sets the index j used in the
                            // opening-balance SortNumber.
                            listOriginalBuchungskreise = listOriginalBuchungskreise.ToList().Distinct().ToList();
                            listOriginalBuchungskreise = listOriginalBuchungskreise.OrderBy(q => q).ToList();
                            // The count includes only company codes from G/L balance lines with a
                            // year of at least 1.
                            faktoren.AnzahlBuchungskreise = listOriginalBuchungskreise.Count;
                        }
                        catch (Exception e)
                        {
                            // After the message is confirmed, the foreach goes on with the next
                            // file. AnzahlBuchungskreise is then left at the value it had before
                            // this file, because the count assignment was skipped.
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (allfiles.Contains("txw_bbcus"))
                {
                    if (!allfiles.Contains("txw_bbcus_mt") && !allfiles.Contains("xlsx") && faktoren.ChkSaldenlisten)
                    {

                        string bal_datei_D = fi.FullName;

                        try
                        {
                            // Customer balance lines are only collected here. They are parsed
                            // fully in SaldenDebitoren.
                            listOriginalSaldenlisteDebitoren.AddRange(File.ReadAllLines(bal_datei_D, this.encoding).ToList());

                            // Each appended file restarts the scan at index 8 of the combined
                            // list. Lines of customer files read earlier are therefore checked
                            // again, and a bad year in an earlier file stops the scan again.
                            for (int i = 8; i < listOriginalSaldenlisteDebitoren.Count; i++)
                            {
                                string[] tDataArray;
                                StringReader textStringReader;
                                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                                try
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteDebitoren[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = true;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }
                                catch (Exception e2)
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteDebitoren[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = false;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }

                                // The result of this conversion is discarded. It only forces a
                                // FormatException for a non-numeric year column, which ends the
                                // scan of this file through the catch below. Lines already read
                                // remain in the list.
                                if (long.TryParse(tDataArray[0], out long bukrs))
                                {
                                    Convert.ToInt64(tDataArray[3]);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (allfiles.Contains("txw_bbven"))
                {
                    if (!allfiles.Contains("txw_bbven_mt") && !allfiles.Contains("xlsx") && faktoren.ChkSaldenlisten)
                    {

                        string bal_datei_K = fi.FullName;

                        try
                        {
                            // Vendor lines are only collected here. SaldenKreditoren parses them
                            // in full after the master data has been read.
                            listOriginalSaldenlisteKreditoren.AddRange(File.ReadAllLines(bal_datei_K, this.encoding).ToList());

                            // As for customers, the index runs over the combined list of all
                            // vendor files read so far, starting again at 8 for each file.
                            for (int i = 8; i < listOriginalSaldenlisteKreditoren.Count; i++)
                            {
                                string[] tDataArray;
                                StringReader textStringReader;
                                Microsoft.VisualBasic.FileIO.TextFieldParser tfp;

                                try
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteKreditoren[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = true;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }
                                catch (Exception e2)
                                {
                                    textStringReader = new StringReader(listOriginalSaldenlisteKreditoren[i]);
                                    tfp = new TextFieldParser(textStringReader);
                                    tfp.Delimiters = new string[] { "\t" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = false;
                                    tDataArray = tfp.ReadFields();
                                    tfp.Dispose();
                                    textStringReader.Dispose();
                                    textStringReader = null;

                                    if (tDataArray == null)
                                    {
                                        continue;
                                    }

                                    for (int k = 0; k < tDataArray.Length; k++)
                                    {
                                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                                    }
                                }

                                // As for customers, the conversion acts only as a check of column
                                // 3. A failure stops the scan of this vendor file with a message.
                                if (long.TryParse(tDataArray[0], out long bukrs))
                                {
                                    Convert.ToInt64(tDataArray[3]);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            MessageBox.Show(e.Message, "Hinweis Import Saldenliste Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (allfiles.Contains("txw_fi_pos"))
                {
                    // The line-item path is kept even when bookings are not selected.
                    // Verdichtungskonten always needs it to build the collective-account map and
                    // the skip list. Only the booking import depends on ChkBuchungen.
                    if (!allfiles.Contains("txw_fi_pos_es_mt") && !allfiles.Contains("xlsx"))
                    {
                        // With several line-item files, the last one enumerated is used for both
                        // paths, so only one line-item file is ever scanned and imported.
                        pathBuchungsliste = fi.FullName;
                        if (faktoren.ChkBuchungen)
                        {
                            pathBuchungsmonate = fi.FullName;
                        }
                    }
                }
            }

            // Order matters. Verdichtungskonten fills dictVerdichtung and
            // kontenrahmen.dictSkipkonten, which the master-data, balance and booking steps read
            // afterwards.
            if (!string.IsNullOrEmpty(pathBuchungsliste))
            {
                // Verdichtungskonten clears kontenrahmen.dictSkipkonten before filling it. Without
                // a line-item file this call does not happen, so the skip list keeps whatever it
                // held when DatenEinlesen started.
                Verdichtungskonten(pathBuchungsliste, faktoren, kontenrahmen);
            }

            // The master data must be loaded before the balances, because the balances take their
            // labels from dictKontenbeschriftungen.
            if (!string.IsNullOrEmpty(pathSachkonten))
            {
                // Sachkonten imports only accounts listed in dictKontenEinzeln, which the G/L
                // balance scan filled above. Without a G/L balance file no G/L master data is
                // imported, unless the set kept entries from an earlier run.
                Sachkonten(pathSachkonten, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(pathDebitoren))
            {
                // Debitoren and Kreditoren look up collective accounts in dictVerdichtung, which
                // Verdichtungskonten filled above. Without a line-item file the lookup finds
                // nothing for new partner numbers.
                Debitoren(pathDebitoren, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(pathKreditoren))
            {
                Kreditoren(pathKreditoren, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }

            // The balance steps run even when no balance list was found; the lists are then empty.
            // Customer and vendor balances are produced only for company codes taken from the G/L
            // balance list.
            SaldenSachkonten(listOriginalSaldenlisteSachkonten, listOriginalBuchungskreise, faktoren, kontenrahmen, thirdPartyProvidersImport);

            // Customer balances take their names from the labels Debitoren stored. Without a
            // customer master file, or for a customer missing from it, BEZEICHNUNG is set to an
            // empty string.
            SaldenDebitoren(listOriginalSaldenlisteDebitoren, listOriginalBuchungskreise, faktoren, kontenrahmen, thirdPartyProvidersImport);

            // Vendor balances likewise take their labels from the entries Kreditoren stored under
            // the vendor-prefixed number.
            SaldenKreditoren(listOriginalSaldenlisteKreditoren, listOriginalBuchungskreise, faktoren, kontenrahmen, thirdPartyProvidersImport);

            // Bookings come last, so the opening-balance postings added by the Salden methods are
            // in ListeBuchung before the line items.
            if (!string.IsNullOrEmpty(pathBuchungsmonate))
            {
                // With ChkBuchungen off, neither this call nor the three Salden methods add
                // anything to ListeBuchung, because the opening postings are also tied to that
                // flag.
                BuchungenMatching(pathBuchungsmonate, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads G/L account master data. Header lines are skipped while the non-empty line count
        /// is at most 7. A row is imported only if column 1 is a number of at least 2000 that also
        /// appears in the G/L balance list. For each imported account, its short name is recorded
        /// for labelling balances.
        /// </summary>
        private void Sachkonten(string pathSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // i counts every line read, blank ones included. It drives the header skip and is
            // passed to ErrorResult together with the exception.
            int i = 0;
            // The reader is created outside the try, so a missing or locked file throws straight
            // to the caller of DatenEinlesen.
            StreamReader SRconv = new StreamReader(pathSachkonten, System.Text.Encoding.UTF8);
            try
            {
                var line0 = SRconv.ReadLine();
                // Reading runs to the end of the file. Unlike the line-item readers, a blank line
                // does not stop the loop; it is only counted.
                while (line0 != null)
                {
                    // Empty lines also advance i, so blank lines within the header count toward
                    // the eight skipped lines.
                    if (string.IsNullOrEmpty(line0))
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else if (i <= 7)
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else
                    {
                        i += 1;
                        // A new record is created for each data row, so nothing carries over from
                        // a row that was skipped or failed.
                        Sachkonto stammSachkonten = new Sachkonto();
                        Unterkonto ukonto = new Unterkonto();

                        string[] tDataArray;

                        try
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }
                        catch (Exception e2)
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = false;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        // A single field means the row had no tab, so it is parsed again with ";"
                        // as the delimiter.
                        if (tDataArray.Length == 1)
                        {
                            tDataArray = null;
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        try
                        {
                            // The master record is dated at the start of the fiscal year and
                            // belongs to the new client number.
                            stammSachkonten.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                            stammSachkonten.MANDANT = faktoren.MandantNummerNeu;

                            // A null array skips the row. i has already been counted, so the
                            // numbers passed to ErrorResult keep matching the file's line count.
                            if (tDataArray == null)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // wenn keine gültige Sachkontonummer, wird datensatz übersprungen

                            if (!long.TryParse(tDataArray[1].Replace("\"", ""), out long konto) )
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }
                            
                            // Numbers below 2000 are not imported as G/L accounts. This threshold
                            // is also used in the customer and vendor master data.
                            if (Convert.ToInt64(tDataArray[1]) < 2000)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // AltKonto is the number without leading zeros, the same form in which
                            // the balance scan stored accounts in dictKontenEinzeln. Example:
                            // "0000400000" becomes "400000", which matches the key "400000".
                            stammSachkonten.AltKonto = Convert.ToInt64(tDataArray[1].Replace("\"", "")).ToString();
                            string neuErweiterteKonto = string.Empty;

                            // Accounts that have no line in the G/L balance list are left out of
                            // the master data.
                            if (!dictKontenEinzeln.TryGetValue(stammSachkonten.AltKonto, out neuErweiterteKonto))
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // KonverterKonto may return "main.sub". In that case the part after
                            // the dot becomes a sub-account of the main account.
                            stammSachkonten.KONTO = kontenrahmen.KonverterKonto(stammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                            // Passing null to TrimEnd removes trailing white-space characters
                            // only, so leading spaces in the names stay.
                            stammSachkonten.KURZBEZ = tDataArray[2].Replace("\"", "").TrimEnd(null);
                            stammSachkonten.BEZEICHNUNG = tDataArray[3].Replace("\"", "").TrimEnd(null);

                            string[] unterkontoSplit = stammSachkonten.KONTO.Split('.');
                            if (unterkontoSplit.Length > 1)
                            {
                                stammSachkonten.KONTO = unterkontoSplit[0];
                                // The sub-account takes over the description. The main account's
                                // names are then cleared, so an empty string is stored as its
                                // label below.
                                ukonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.MandantNummerNeu), faktoren.WjBeginn, unterkontoSplit[1], stammSachkonten.BEZEICHNUNG, unterkontoSplit[0]);
                                stammSachkonten.KURZBEZ = "";
                                stammSachkonten.BEZEICHNUNG = "";
                            }

                            // The KONTO value must be numeric at this point, because ToUInt64
                            // throws otherwise and the row goes to ErrorResult.
                            stammSachkonten.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammSachkonten.KONTO), stammSachkonten.AltKonto, faktoren);

                            // TypKonto "S" marks G/L records; the customer reader sets "D" and the
                            // vendor reader "K".
                            stammSachkonten.TypKonto = "S";

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonten);

                            // The first label stored for a converted number is kept. A later row
                            // that maps to the same number does not replace it.
                            if (!dictKontenbeschriftungen.ContainsKey(stammSachkonten.KONTO))
                            {
                                dictKontenbeschriftungen.Add(stammSachkonten.KONTO, stammSachkonten.KURZBEZ);
                            }

                            // Only a sub-account that UnterkontoSachkontoErmitteln marked as "UK"
                            // is passed on.
                            if (ukonto.SATZARTUKTO == "UK")
                            {
                                // Sub-accounts go into a separate list. The main account record
                                // itself has already been added to ListeStammSachkonten above.
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(ukonto);
                            }
                        }
                        catch (Exception e)
                        {
                            // ErrorResult decides whether to go on. "OK" skips the row. Any other
                            // result aborts the file, skipping the Distinct and sort below.
                            if (stammSachkonten.ErrorResult(e, i).ToString() == "OK")
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        line0 = SRconv.ReadLine();
                    }
                }
            }
            finally
            {
                if (SRconv != null)
                {
                    ((System.IDisposable)SRconv).Dispose();
                }
            }
            // Distinct and the numeric sort run only after the whole file was read. Each replaces
            // the list with a new list rather than changing it in place.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.ToList().Distinct().ToList();
            // The list is sorted by the numeric value of KONTO. A non-numeric KONTO would throw
            // here.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Sachkonto>();
        }
        /// <summary>
        /// Reads customer master data. Three column layouts are recognised. The 29-field layout and
        /// any row whose column 2 is numeric take the number from column 2. Otherwise the number
        /// comes from column 1, and the address fields sit at different positions. Numbers below
        /// 2000 are skipped, and the customer prefix is placed before the converted number.
        /// </summary>
        private void Debitoren(string pathDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The same header rule as in Sachkonten applies: the first eight lines read, blank
            // ones included, are skipped. Each later row is split by tab, then by unquoted tab,
            // then by semicolon.
            int i = 0;
            // Customer master data is always read as UTF-8. The reader is opened outside the try,
            // so a missing file throws to the caller of DatenEinlesen.
            StreamReader SRconv = new StreamReader(pathDebitoren, System.Text.Encoding.UTF8);
            try
            {
                var line0 = SRconv.ReadLine();
                while (line0 != null)
                {
                    if (string.IsNullOrEmpty(line0))
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else if (i <= 7)
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else
                    {
                        i += 1;
                        // Personenkonto serves for both customers and vendors; TypKonto, set to
                        // "D" below, tells them apart.
                        Personenkonto stammDebitoren = new Personenkonto();

                        long konto;
                        string[] tDataArray;

                        try
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }
                        catch (Exception e2)
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = false;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        if (tDataArray.Length == 1)
                        {
                            tDataArray = null;
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        try
                        {
                            stammDebitoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                            stammDebitoren.MANDANT = faktoren.MandantNummerNeu;

                            if (tDataArray == null)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // wenn keine gültige Sachkontonummer, wird datensatz übersprungen

                            if (!long.TryParse(tDataArray[1].Replace("\"", ""), out konto))
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // In the 29-field export, column 2 holds the customer number and the
                            // name is in column 3.
                            if (tDataArray.Length == 29)
                            {
                                // Column 2 has not been checked in this layout. A non-numeric
                                // value throws here, and the row goes to ErrorResult instead of
                                // being skipped quietly.
                                if (Convert.ToInt64(tDataArray[2]) < 2000)
                                {
                                    line0 = SRconv.ReadLine();
                                    continue;
                                }

                                // The round trip through UInt64 removes leading zeros, so
                                // "0000012345" becomes "12345" before KonverterKonto sees it.
                                stammDebitoren.AltKonto = Convert.ToUInt64(tDataArray[2].Replace("\"", "")).ToString();
                                stammDebitoren.KONTO = kontenrahmen.KonverterKonto(stammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                                // The converted number must be numeric, because Convert.ToUInt64
                                // throws otherwise and the row goes to ErrorResult.
                                stammDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammDebitoren.KONTO), stammDebitoren.AltKonto, faktoren);
                                // The prefix is added after the number is extended, so KONTO ends
                                // up as prefix plus extended number. The label key and the balance
                                // key use the same form.
                                stammDebitoren.KONTO = faktoren.PraefixDebitor + stammDebitoren.KONTO;
                                stammDebitoren.KURZBEZ = tDataArray[3].Replace("\"", "");
                                stammDebitoren.BEZEICHNUNG = tDataArray[3].Replace("\"", "");
                                stammDebitoren.BEZEICHNUNG2 = tDataArray[4].Replace("\"", "");
                                stammDebitoren.STEUERNUMMER = tDataArray[5].Replace("\"", "");
                                stammDebitoren.USTID = tDataArray[7].Replace("\"", "");
                                stammDebitoren.STRASSE = tDataArray[9].Replace("\"", "");
                                stammDebitoren.ORT = tDataArray[10].Replace("\"", "");
                                stammDebitoren.PLZ = tDataArray[14].Replace("\"", "");
                                stammDebitoren.POSTFACH = tDataArray[15].Replace("\"", "");
                                // LAND first takes the raw country field; the check below may
                                // shorten it.
                                stammDebitoren.LAND = tDataArray[13].Replace("\"", "");

                                // Two-letter country codes are also kept as the ISO code. For
                                // LAND, only "DE" is shortened to "D", and other codes stay
                                // unchanged.
                                if (tDataArray[13].Replace("\"", "").Length == 2)
                                {
                                    // Replace acts on every occurrence of "DE", but in a text of
                                    // exactly two letters the only value it can change is "DE"
                                    // itself.
                                    stammDebitoren.LAND = stammDebitoren.LAND.Replace("DE", "D");
                                    stammDebitoren.LandIsoCode = tDataArray[13].Replace("\"", "");
                                }
                            }
                            else
                            {
                                // When the row has another field count but column 2 is still
                                // numeric, the same column positions as in the 29-field layout are
                                // used.
                                if (long.TryParse(tDataArray[2].Replace("\"", ""), out konto))
                                {
                                    if (Convert.ToInt64(tDataArray[2]) < 2000)
                                    {
                                        line0 = SRconv.ReadLine();
                                        continue;
                                    }

                                    stammDebitoren.AltKonto = Convert.ToUInt64(tDataArray[2].Replace("\"", "")).ToString();
                                    stammDebitoren.KONTO = kontenrahmen.KonverterKonto(stammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                                    stammDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammDebitoren.KONTO), stammDebitoren.AltKonto, faktoren);
                                    stammDebitoren.KONTO = faktoren.PraefixDebitor + stammDebitoren.KONTO;
                                    stammDebitoren.KURZBEZ = tDataArray[3].Replace("\"", "");
                                    stammDebitoren.BEZEICHNUNG = tDataArray[3].Replace("\"", "");
                                    stammDebitoren.BEZEICHNUNG2 = tDataArray[4].Replace("\"", "");
                                    stammDebitoren.STEUERNUMMER = tDataArray[5].Replace("\"", "");
                                    stammDebitoren.USTID = tDataArray[7].Replace("\"", "");
                                    stammDebitoren.STRASSE = tDataArray[9].Replace("\"", "");
                                    stammDebitoren.ORT = tDataArray[10].Replace("\"", "");
                                    stammDebitoren.PLZ = tDataArray[14].Replace("\"", "");
                                    stammDebitoren.POSTFACH = tDataArray[15].Replace("\"", "");
                                    stammDebitoren.LAND = tDataArray[13].Replace("\"", "");

                                    if (tDataArray[13].Replace("\"", "").Length == 2)
                                    {
                                        stammDebitoren.LAND = stammDebitoren.LAND.Replace("DE", "D");
                                        stammDebitoren.LandIsoCode = tDataArray[13].Replace("\"", "");
                                    }
                                }
                                else
                                {
                                    // In this layout column 2 is text, so the number is read from
                                    // column 1. All following fields are shifted: the name is in
                                    // 2, the postcode in 12 and the country in 16.
                                    if (!long.TryParse(tDataArray[1].Replace("\"", ""), out konto))
                                    {
                                        line0 = SRconv.ReadLine();
                                        continue;
                                    }

                                    // The threshold applies to the number as read, so "0001999"
                                    // counts as 1999 and the row is skipped.
                                    if (Convert.ToInt64(tDataArray[1]) < 2000)
                                    {
                                        line0 = SRconv.ReadLine();
                                        continue;
                                    }

                                    // Unlike the other layouts, the number is stored as read, so
                                    // any leading zeros stay in AltKonto.
                                    stammDebitoren.AltKonto = tDataArray[1].Replace("\"", "");
                                    // KonverterKonto receives the number with its leading zeros in
                                    // this layout, unlike the other two layouts, which pass the
                                    // number without them.
                                    stammDebitoren.KONTO = kontenrahmen.KonverterKonto(stammDebitoren.AltKonto, faktoren.KrWechselAktiv);
                                    stammDebitoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammDebitoren.KONTO), stammDebitoren.AltKonto, faktoren);
                                    stammDebitoren.KONTO = faktoren.PraefixDebitor + stammDebitoren.KONTO;
                                    stammDebitoren.KURZBEZ = tDataArray[2].Replace("\"", "");
                                    stammDebitoren.BEZEICHNUNG = tDataArray[2].Replace("\"", "");
                                    stammDebitoren.BEZEICHNUNG2 = tDataArray[3].Replace("\"", "");
                                    stammDebitoren.STEUERNUMMER = tDataArray[4].Replace("\"", "");
                                    stammDebitoren.USTID = tDataArray[6].Replace("\"", "");
                                    stammDebitoren.STRASSE = tDataArray[9].Replace("\"", "");
                                    stammDebitoren.ORT = tDataArray[10].Replace("\"", "");
                                    // This layout sets no P.O. box; POSTFACH keeps its default.
                                    stammDebitoren.PLZ = tDataArray[12].Replace("\"", "");
                                    stammDebitoren.LAND = tDataArray[16].Replace("\"", "");

                                    if (tDataArray[16].Replace("\"", "").Length == 2)
                                    {
                                        stammDebitoren.LAND = stammDebitoren.LAND.Replace("DE", "D");
                                        stammDebitoren.LandIsoCode = tDataArray[16].Replace("\"", "");
                                    }
                                }
                            }

                            stammDebitoren.TypKonto = "D";

                            // When no collective account is found, VERDICHTKONTO is converted from
                            // an empty string and is then not extended.
                            string neuverdichtetesKonto = string.Empty;

                            // The lookup key is AltKonto converted through Int64, so in the
                            // column-1 layout leading zeros are dropped for the lookup although
                            // AltKonto keeps them. Example: "0012345" is looked up as "12345", the
                            // form Verdichtungskonten stored.
                            if (dictVerdichtung.ContainsKey(Convert.ToInt64(stammDebitoren.AltKonto).ToString()))
                            {
                                neuverdichtetesKonto = dictVerdichtung[Convert.ToInt64(stammDebitoren.AltKonto).ToString()];
                            }

                            stammDebitoren.VERDICHTKONTO = neuverdichtetesKonto;
                            stammDebitoren.VERDICHTKONTO = kontenrahmen.KonverterKonto(stammDebitoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            if (!string.IsNullOrEmpty(stammDebitoren.VERDICHTKONTO))
                            {
                                // Extending requires the converted collective account to be
                                // numeric, since ToUInt64 throws otherwise.
                                stammDebitoren.VerdichtungskontoErweitern(Convert.ToUInt64(stammDebitoren.VERDICHTKONTO), faktoren);
                            }

                            // The customer is added whether or not a collective account was found
                            // for it.
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(stammDebitoren);

                            // The label is keyed by the prefixed KONTO. SaldenDebitoren builds
                            // KONTO the same way and so finds it, and an earlier label under the
                            // same key is kept.
                            if (!dictKontenbeschriftungen.ContainsKey(stammDebitoren.KONTO))
                            {
                                dictKontenbeschriftungen.Add(stammDebitoren.KONTO, stammDebitoren.KURZBEZ);
                            }
                        }
                        catch (Exception e)
                        {
                            // Returning here skips Distinct and the sort, so the rows added so far
                            // stay in ListeStammDebitoren in file order.
                            if (stammDebitoren.ErrorResult(e, i).ToString() == "OK")
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        line0 = SRconv.ReadLine();
                    }
                }
            }
            finally
            {
                if (SRconv != null)
                {
                    ((System.IDisposable)SRconv).Dispose();
                }
            }
            // Distinct and the sort replace the list with new lists, and only after a complete
            // read.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.ToList().Distinct().ToList();
            // The sort parses KONTO including the customer prefix. This requires the prefix to
            // consist of digits, otherwise Convert.ToInt64 throws to the caller.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
        }
        /// <summary>
        /// Reads vendor master data. The vendor number is taken from column 2 and must be at least
        /// 2000. A row needs at least 30 fields, because the industry is read from column 29.
        /// Shorter rows end up in ErrorResult.
        /// </summary>
        private void Kreditoren(string pathKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same line counter, header rule and parsing sequence as in the other master-data
            // readers.
            int i = 0;
            StreamReader SRconv = new StreamReader(pathKreditoren, System.Text.Encoding.UTF8);
            try
            {
                var line0 = SRconv.ReadLine();
                while (line0 != null)
                {
                    if (string.IsNullOrEmpty(line0))
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else if (i <= 7)
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else
                    {
                        i += 1;
                        Personenkonto stammKreditoren = new Personenkonto();

                        long konto;
                        string[] tDataArray;

                        try
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }
                        catch (Exception e2)
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = false;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        if (tDataArray.Length == 1)
                        {
                            tDataArray = null;
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        try
                        {
                            stammKreditoren.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                            stammKreditoren.MANDANT = faktoren.MandantNummerNeu;

                            if (tDataArray == null)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // wenn keine gültige Sachkontonummer, wird datensatz übersprungen

                            if (!long.TryParse(tDataArray[2].Replace("\"", ""), out konto))
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            if (Convert.ToInt64(tDataArray[2]) < 2000)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // The UInt64 round trip removes leading zeros, e.g. "0000070001"
                            // becomes "70001".
                            stammKreditoren.AltKonto = Convert.ToUInt64(tDataArray[2].Replace("\"", "")).ToString();
                            stammKreditoren.KONTO = kontenrahmen.KonverterKonto(stammKreditoren.AltKonto, faktoren.KrWechselAktiv);
                            stammKreditoren.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(stammKreditoren.KONTO), stammKreditoren.AltKonto, faktoren);
                            // The vendor prefix is added after the number is extended. The vendor
                            // balances build KONTO the same way, so the labels match.
                            stammKreditoren.KONTO = faktoren.PraefixKreditorK + stammKreditoren.KONTO;
                            stammKreditoren.KURZBEZ = tDataArray[3].Replace("\"", "");
                            stammKreditoren.BEZEICHNUNG = tDataArray[3].Replace("\"", "");
                            stammKreditoren.BEZEICHNUNG2 = tDataArray[4].Replace("\"", "");
                            // The address columns differ from the customer layout: street 8, city
                            // 9, country 12, postcode 13 and P.O. box 14.
                            stammKreditoren.ORT = tDataArray[9].Replace("\"", "");
                            stammKreditoren.PLZ = tDataArray[13].Replace("\"", "");
                            stammKreditoren.POSTFACH = tDataArray[14].Replace("\"", "");
                            stammKreditoren.LAND = tDataArray[12].Replace("\"", "").Replace("\"", "");

                            // As for customers, "DE" becomes "D" in LAND, and two-letter codes are
                            // kept as the ISO code.
                            if (tDataArray[12].Replace("\"", "").Length == 2)
                            {
                                stammKreditoren.LAND = stammKreditoren.LAND.Replace("DE", "D");
                                stammKreditoren.LandIsoCode = tDataArray[12].Replace("\"", "");
                            }

                            // Column 16 fills PLZPOSTFACH, a field the customer reader leaves
                            // unset.
                            stammKreditoren.PLZPOSTFACH = tDataArray[16].Replace("\"", "");
                            stammKreditoren.BRANCHE = tDataArray[29].Replace("\"", "");
                            stammKreditoren.STRASSE = tDataArray[8].Replace("\"", "");
                            stammKreditoren.TypKonto = "K";
                            string neuverdichtetesKonto = string.Empty;
                            // AltKonto has already gone through UInt64, so its Int64 text is the
                            // same string, and ContainsKey and the indexer use the same key.
                            if (dictVerdichtung.ContainsKey(Convert.ToInt64(stammKreditoren.AltKonto).ToString()))
                            {
                                neuverdichtetesKonto = dictVerdichtung[stammKreditoren.AltKonto];
                            }

                            stammKreditoren.VERDICHTKONTO = neuverdichtetesKonto;
                            stammKreditoren.VERDICHTKONTO = kontenrahmen.KonverterKonto(stammKreditoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            if (!string.IsNullOrEmpty(stammKreditoren.VERDICHTKONTO))
                            {
                                stammKreditoren.VerdichtungskontoErweitern(Convert.ToUInt64(stammKreditoren.VERDICHTKONTO), faktoren);
                            }
                            // The vendor is added whether or not a collective account was found
                            // for it.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(stammKreditoren);

                            // Vendor labels are keyed by the vendor-prefixed KONTO, so a customer
                            // and a vendor with the same digits get separate entries as long as
                            // the two prefixes differ.
                            if (!dictKontenbeschriftungen.ContainsKey(stammKreditoren.KONTO))
                            {
                                dictKontenbeschriftungen.Add(stammKreditoren.KONTO, stammKreditoren.KURZBEZ);
                            }
                        }
                        catch (Exception e)
                        {
                            // As for customers, "OK" skips the row, and any other result leaves
                            // the method with the list unsorted.
                            if (stammKreditoren.ErrorResult(e, i).ToString() == "OK")
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        line0 = SRconv.ReadLine();
                    }
                }
            }
            finally
            {
                if (SRconv != null)
                {
                    ((System.IDisposable)SRconv).Dispose();
                }
            }
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.ToList().Distinct().ToList();
            // The numeric sort includes the vendor prefix, which must consist of digits for
            // Convert.ToInt64 to succeed.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
        }
        /// <summary>
        /// Scans the line-item file once, before anything else. For every line with a partner
        /// number, it records partner number → collective account (column 69) in dictVerdichtung.
        /// Each collective account, and accounts 9000 to 9009 scaled by MultiplikatorSachkonten, go
        /// into the skip list. This list is cleared first, so it reflects only this file.
        /// </summary>
        private void Verdichtungskonten(string pathBuchungenSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen)
        {
            kontenrahmen.dictSkipkonten.Clear();
            // i counts lines read so that the eight header lines are skipped; it is not used for
            // anything else in this method.
            int i = 0;
            // The line-item file is read as UTF-8. The reader is opened outside the try, so a
            // missing file throws to DatenEinlesen.
            StreamReader SRconv = new StreamReader(pathBuchungenSachkonten, System.Text.Encoding.UTF8);
            try
            {
                var line0 = SRconv.ReadLine();
                // Reading stops at the first empty line. Any line items after a blank line are not
                // scanned.
                while (!string.IsNullOrEmpty(line0))
                {
                    // Because the loop condition stops at an empty line, a blank line among the
                    // first eight lines ends the scan before any data row is read.
                    if (i <= 7)
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else
                    {
                        i += 1;

                        string[] tDataArray;

                        try
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }
                        catch (Exception e2)
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = false;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        if (tDataArray.Length == 1)
                        {
                            tDataArray = null;
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        try
                        {
                            string neuverdichtetesKonto = string.Empty;
                            // Column 23 is tried first and column 22 second. Both are read as
                            // numbers, so leading zeros are removed. The collective account is
                            // normalised the same way only when one of them is set.
                            string verdichtungskontonr = tDataArray[23].Replace("\"", "");
                            string debitorennr = tDataArray[22].Replace("\"", "");
                            // Column 69 is read for every row. A row with fewer than 70 fields
                            // throws here, and the catch moves on to the next line.
                            string collectivaccountlink = tDataArray[69].Replace("\"", "");

                            if (!string.IsNullOrEmpty(verdichtungskontonr))
                            {
                                neuverdichtetesKonto = Convert.ToInt64(verdichtungskontonr).ToString();
                                // Example: column 23 "0000012345" and column 69 "0000140000" give
                                // the entry "12345" → "140000", and "140000" is added to the skip
                                // list below.
                                collectivaccountlink = Convert.ToInt64(collectivaccountlink).ToString();
                            }
                            else if (!string.IsNullOrEmpty(debitorennr))
                            {
                                // Column 22 is used only when column 23 is empty, and the
                                // collective account is normalised the same way.
                                neuverdichtetesKonto = Convert.ToInt64(debitorennr).ToString();
                                collectivaccountlink = Convert.ToInt64(collectivaccountlink).ToString();
                            }

                            // Lines without a partner number add nothing. A non-numeric number
                            // makes the conversion throw, and the catch below then moves on to the
                            // next line.
                            if (!string.IsNullOrEmpty(neuverdichtetesKonto))
                            {
                                // Later rows for the same partner do not change the mapping.
                                // dictVerdichtung is not cleared, so mappings from an earlier
                                // import on this instance also stay.
                                if (!dictVerdichtung.ContainsKey(neuverdichtetesKonto))
                                    dictVerdichtung.Add(neuverdichtetesKonto, collectivaccountlink);

                                // The skip list uses the value 0 as a placeholder. Only the key
                                // matters to callers of SkipKontoCheckNeu.
                                if (!kontenrahmen.dictSkipkonten.ContainsKey(collectivaccountlink))
                                {
                                    kontenrahmen.dictSkipkonten.Add(collectivaccountlink, 0);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // Any exception from a row, whether from a short row or a non-numeric
                            // number, only skips that row; no message is shown.
                            line0 = SRconv.ReadLine();
                            continue;
                        }

                        line0 = SRconv.ReadLine();
                    }
                }
            }
            finally
            {
                if (SRconv != null)
                {
                    ((System.IDisposable)SRconv).Dispose();
                }
            }

            // For example, with MultiplikatorSachkonten = 10 the keys "90000", "90010", … "90090"
            // are added. With a multiplier of 1 they are "9000" to "9009".
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9000 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9000 * faktoren.MultiplikatorSachkonten), 0);
            }
            // Each guard avoids the ArgumentException that Dictionary.Add throws for an existing
            // key, for example when a collective account from the file has the same number as one
            // of these keys.
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9001 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9001 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9002 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9002 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9003 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9003 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9004 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9004 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9005 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9005 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9006 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9006 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9007 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9007 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9008 * faktoren.MultiplikatorSachkonten)))
            {
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9008 * faktoren.MultiplikatorSachkonten), 0);
            }
            if (!kontenrahmen.dictSkipkonten.ContainsKey(Convert.ToString(9009 * faktoren.MultiplikatorSachkonten)))
            {
                // After this method the skip list holds the collective accounts found in this file
                // plus these ten keys.
                kontenrahmen.dictSkipkonten.Add(Convert.ToString(9009 * faktoren.MultiplikatorSachkonten), 0);
            }
        }
        /// <summary>
        /// Converts each line item into a Buchung. Lines with an amount of zero, lines on a skipped
        /// account, and lines outside PeriodeVon..PeriodeBis are dropped. With Aufbereitung 1 the
        /// lines are stored one by one. With 0 they are collected and passed to Einzelbuchungen,
        /// which builds the contra accounts per document.
        /// </summary>
        private void BuchungenMatching(string pathBuchungenSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // i counts every line read and is passed to ErrorResult for lines that fail.
            int i = 0;

            // Bookings come from the same line-item file that Verdichtungskonten scanned, read as
            // UTF-8.
            StreamReader SRconv = new StreamReader(pathBuchungenSachkonten, System.Text.Encoding.UTF8);
            // Fixing en-US makes "." the decimal separator and "," the thousands separator for
            // amounts, whatever the culture of the machine.
            System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Filled only in Aufbereitung 0 and handed to Einzelbuchungen after the whole file is
            // read; in mode 1 it stays empty.
            List<Buchung> buchungsliste = new List<Buchung>();

            try
            {
                var line0 = SRconv.ReadLine();
                // As in Verdichtungskonten, reading ends at the first empty line.
                while (!string.IsNullOrEmpty(line0))
                {
                    if (i <= 7)
                    {
                        i += 1;
                        line0 = SRconv.ReadLine();
                    }
                    else
                    {
                        i += 1;

                        // The Unterkonto here only splits a "main.sub" result; it is not added to
                        // any list by this method.
                        Buchung buchung = new Buchung();
                        Unterkonto ukonto = new Unterkonto();

                        string[] tDataArray;

                        try
                        {
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { "\t" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }
                        catch (Exception e2)
                        {
                            // Unlike the other readers, there is no retry without quotes: the
                            // error is shown and the line is skipped through the null check below.
                            tDataArray = null;
                            MessageBox.Show(e2.Message, "Hinweis Sachkontenbuchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                        if (tDataArray == null)
                        {
                            line0 = SRconv.ReadLine();
                            continue;
                        }

                        if (tDataArray.Length == 1)
                        {
                            tDataArray = null;
                            StringReader textStringReader = new StringReader(line0);
                            Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                            tfp.Delimiters = new string[] { ";" };
                            tfp.TextFieldType = FieldType.Delimited;
                            tfp.HasFieldsEnclosedInQuotes = true;
                            tDataArray = tfp.ReadFields();
                            tfp.Dispose();
                            textStringReader.Dispose();
                            textStringReader = null;
                        }

                        try
                        {
                            buchung.MANDANT = faktoren.MandantNummerNeu;
                            // Columns used: 1 = company code, 2 = document number (also the
                            // grouping key), 4 = fiscal-year period, 9 = G/L account, 14 = amount,
                            // 31 = cost centre, 70 = text, 71/80/45 = dates.
                            buchung.BUCHUNGSKREIS = Convert.ToInt32(tDataArray[1].Replace("\"", ""));
                            buchung.BELEGNR = tDataArray[2].Replace("\"", "");
                            buchung.SortNumber = tDataArray[2].Replace("\"", "");
                            // Column 9 is converted before the partner columns are looked at, so
                            // it must be numeric even when a partner number then replaces it.
                            buchung.AltKonto = Convert.ToInt64(tDataArray[9].Replace("\"", "")).ToString();
                            string debitorennr = tDataArray[23].Replace("\"", "");
                            string kreditorennr = tDataArray[22].Replace("\"", "");
                            // A partner number in column 23 takes priority over one in column 22.
                            // The prefixed number then replaces the G/L account.
                            if (!string.IsNullOrEmpty(debitorennr))
                            {
                                // Example: column 23 "0000012345" with a customer prefix of "1"
                                // gives AltKonto "112345".
                                buchung.AltKonto = Convert.ToInt64(debitorennr).ToString();
                                buchung.AltKonto = faktoren.PraefixDebitor + buchung.AltKonto;
                            }
                            else if (!string.IsNullOrEmpty(kreditorennr))
                            {
                                buchung.AltKonto = Convert.ToInt64(kreditorennr).ToString();
                                buchung.AltKonto = faktoren.PraefixKreditorK + buchung.AltKonto;
                            }
                            // SkipKontoCheckNeu is only consulted to drop lines whose account maps
                            // to 0. KONTO is then recomputed from AltKonto by KonverterKonto.
                            buchung.KONTO = kontenrahmen.SkipKontoCheckNeu(buchung.AltKonto);

                            // If the skip result is not numeric, the zero test is not applied and
                            // the line is kept.
                            if (double.TryParse(buchung.KONTO, out double sachkontonr))
                            {
                                if (Convert.ToDouble(buchung.KONTO) == 0)
                                {
                                    line0 = SRconv.ReadLine();
                                    continue;
                                }
                            }

                            // KONTO is recomputed from AltKonto, prefix included, so
                            // KonverterKonto receives the prefixed partner number for partner
                            // lines.
                            buchung.KONTO = kontenrahmen.KonverterKonto(buchung.AltKonto, faktoren.KrWechselAktiv);

                            string[] unterkontoSplit = buchung.KONTO.Split('.');
                            // KonverterKonto may return "main.sub". UnterkontoBuchungErmitteln
                            // then supplies the main account and the sub-account number.
                            if (unterkontoSplit.Length > 1)
                            {
                                ukonto.UnterkontoBuchungErmitteln(unterkontoSplit[0], unterkontoSplit[1]);
                                buchung.UKONTO_KONTO = ukonto.UKTO_KONTONR;
                                buchung.KONTO = ukonto.KONTO;
                            }

                            // KONTO must be numeric at this point, because Convert.ToUInt64 throws
                            // otherwise and the line goes to ErrorResult.
                            buchung.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(buchung.KONTO), buchung.AltKonto, faktoren);
                            // Column 4 holds the period that sets the booking month. It is also
                            // compared with PeriodeVon and PeriodeBis below.
                            buchung.WjMonat = Convert.ToInt32(tDataArray[4].Replace("\"",string.Empty));
                            // The booking date is derived from the fiscal-year period, not from a
                            // date in the file.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            // ToShortDateString and DateTime.Parse both use the current culture,
                            // so the month and year read back are those of the computed booking
                            // date.
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            string dbetrag = tDataArray[14].Replace("\"", string.Empty);
                            // A minus anywhere in the field makes the amount negative. For
                            // example, "1,234.50-" becomes -1234.5 with en-US parsing, where ","
                            // is the thousands separator.
                            if (dbetrag.Contains("-"))
                            {
                                dbetrag = dbetrag.Replace("-", string.Empty);
                                buchung.BETRAG = Convert.ToDouble(dbetrag, enUS) * -1;
                            }
                            else
                            {
                                // Without a minus the text is parsed as it is. An empty amount
                                // field throws a FormatException, and the line goes to
                                // ErrorResult.
                                buchung.BETRAG = Convert.ToDouble(dbetrag, enUS);
                            }

                            // Negative amounts are credit (Haben) and positive amounts are debit
                            // (Soll). The sign stays in BETRAG.
                            if (buchung.BETRAG < 0)
                            {
                                // BetragHaben keeps the negative sign, e.g. -119 stays -119, and
                                // BetragSoll is not set for such a line.
                                buchung.BetragHaben = buchung.BETRAG;
                            }
                            else
                            {
                                buchung.BetragSoll = buchung.BETRAG;
                            }

                            // This check comes after the Soll/Haben split, but a zero line is
                            // never added, so the split has no effect for it.
                            if (buchung.BETRAG == 0)
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }

                            // Column 31 supplies the first cost centre; this reader does not fill
                            // KOST2.
                            buchung.KOST1 = tDataArray[31].Replace("\"", ""); //kostenstelle_1;
                            buchung.BUCHUNGSTEXT = tDataArray[70].Replace("\"", "").Replace(";", "-");
                            // "00.00.0000" marks an empty SAP date and is treated as missing. The
                            // document date falls back to column 80, then 71, then 45, and finally
                            // the booking date.
                            string belegdat = tDataArray[80].Replace("\"", "").Replace("00.00.0000", string.Empty);
                            string valutadat = tDataArray[71].Replace("\"", "").Replace("00.00.0000", string.Empty);
                            string valutadat2 = tDataArray[45].Replace("\"", "").Replace("00.00.0000", string.Empty);//Faellt ZADT
                            
                            if (!string.IsNullOrEmpty(belegdat))
                            {
                                buchung.BELEGDATUM = belegdat;
                            }
                            else if (!string.IsNullOrEmpty(valutadat))
                            {
                                buchung.BELEGDATUM = valutadat;
                            }
                            else if (!string.IsNullOrEmpty(valutadat2))
                            {
                                buchung.BELEGDATUM = valutadat2;
                            }
                            else
                            {
                                // When the file gives no usable date, the booking date computed
                                // from the period stands in as the document date.
                                buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            }

                            // Abweichungen WJbeginn einlesen

                            bool isDateBelegdat = DateTime.TryParse(belegdat, out var dateBelegdat);
                            bool isDateValutadat = DateTime.TryParse(belegdat, out var dateValutadat);

                            // A document date before the fiscal year start is replaced by the date
                            // in column 45, if that date falls inside WjBeginn..WjEnde. A missing
                            // or unparsable column-45 date leaves the value unchanged.
                            if (isDateBelegdat && isDateValutadat && Convert.ToDateTime(belegdat) < Convert.ToDateTime(faktoren.WjBeginn))
                            {
                                try
                                {
                                    if (Convert.ToDateTime(valutadat2) >= Convert.ToDateTime(faktoren.WjBeginn) && Convert.ToDateTime(valutadat2) <= Convert.ToDateTime(faktoren.WjEnde))
                                    {
                                        buchung.BELEGDATUM = valutadat2;
                                    }
                                }
                                catch { }
                            }

                            // BELEGDATUM must parse as a date here. Otherwise the line goes to
                            // ErrorResult.
                            buchung.BelegdatumsPruefung(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            // VALUTADATUM always comes from column 71, whichever column supplied
                            // BELEGDATUM.
                            buchung.VALUTADATUM = tDataArray[71].Replace("\"", "").Replace("00.00.0000", string.Empty);
                            // The clearing account is only a default contra account.
                            // Einzelbuchungen replaces it per document.
                            buchung.GEGENKONTO = faktoren.NeuSkrVerrechnungsKonto.ToString();

                            // Line items get booking key "4"; the opening-balance postings from
                            // the Salden methods use "7".
                            buchung.BUCHUNGSSL = "4";

                            // Lines outside the period range are parsed fully and then dropped
                            // without a message.
                            if (buchung.WjMonat >= faktoren.PeriodeVon && buchung.WjMonat <= faktoren.PeriodeBis)
                            {
                                if (faktoren.Aufbereitung == 1)
                                {
                                    // At most 2,000,000 lines go into ListeBuchung. Further lines
                                    // go into ListeBuchung2.
                                    if (thirdPartyProvidersImport.ListeBuchung.Count < 2000000)
                                    {
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                    }
                                    else
                                    {
                                        thirdPartyProvidersImport.ListeBuchung2.Add(buchung);
                                    }
                                }
                                else
                                {
                                    buchungsliste.Add(buchung);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // Returning ends the read at once. In mode 0 Einzelbuchungen is then
                            // not called and the lines collected in buchungsliste are lost, while
                            // lines already added in mode 1 stay in the lists.
                            if (buchung.ErrorResult(e, i).ToString() == "OK")
                            {
                                line0 = SRconv.ReadLine();
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        line0 = SRconv.ReadLine();
                    }
                }
            }
            finally
            {
                if (SRconv != null)
                {
                    ((System.IDisposable)SRconv).Dispose();
                }
            }

            // With Aufbereitung 1 the lines were already added unchanged. Only mode 0 builds
            // contra accounts per document.
            if (faktoren.Aufbereitung == 0)
            {
                // Einzelbuchungen runs outside any catch, so an exception there propagates to the
                // caller of DatenEinlesen.
                Einzelbuchungen(buchungsliste, faktoren, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Groups the line items by SortNumber, which holds the document number. A document with a
        /// single line is passed on unchanged. For documents with several lines, an account is
        /// treated as a personal account when its converted number is above NeuBisSachkonten. The
        /// number of distinct personal accounts decides how the contra accounts are set: case 0, 1
        /// or 2.
        /// </summary>
        private void Einzelbuchungen(List<Buchung> buchungsliste, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung buchung = new Buchung();
            // GroupBy keeps the order in which each SortNumber first appears, and lines keep their
            // file order inside a group. SortNumber holds only the document number, so lines of
            // different company codes with the same number fall into one group.
            foreach (var item in buchungsliste.GroupBy(b => b.SortNumber))
            {
                buchung = new Buchung();
                if (item.Count() == 1)
                {
                    // A single line is added as the same object and keeps the clearing account
                    // that BuchungenMatching set as GEGENKONTO.
                    buchung = item.First();
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                else
                {

                    // The group is copied into a list so that it can be sorted and its lines
                    // flagged before writing.
                    List<Buchung> liSammelbuchung = new List<Buchung>();

                    foreach (var buchungvie in item)
                    {
                        liSammelbuchung.Add(buchungvie);
                    }

                    int fall = 0;
                    double beznfix = 0;
                    List<string> liZuBeList = new List<string>();
                    // A line contributes its GEGENKONTO only when its own KONTO is a G/L account.
                    // Since GEGENKONTO holds the clearing account here, that account counts as a
                    // personal account if its number is above NeuBisSachkonten.
                    for (int i = 0; i < liSammelbuchung.Count; i++)
                    {
                        // Convert.ToUInt64 requires KONTO and GEGENKONTO to be numeric. This
                        // method has no catch, so a non-numeric value ends the whole grouping with
                        // an exception.
                        if (Convert.ToUInt64(liSammelbuchung[i].KONTO) > faktoren.NeuBisSachkonten)
                        {
                            liZuBeList.Add(liSammelbuchung[i].KONTO);
                        }
                        else if (Convert.ToUInt64(liSammelbuchung[i].GEGENKONTO) > faktoren.NeuBisSachkonten)
                        {
                            liZuBeList.Add(liSammelbuchung[i].GEGENKONTO);
                        }
                    }

                    // Only the number of distinct personal accounts matters, so the same customer
                    // on several lines of a document counts once.
                    liZuBeList = liZuBeList.Distinct().ToList();
                    if (liZuBeList.Count == 0)
                    {
                        fall = 0;
                        // Case 0, no personal account. The line with the largest absolute amount
                        // comes first and becomes the counter-entry for all the others.
                        liSammelbuchung = liSammelbuchung.OrderByDescending(maxBetrag => Math.Abs(maxBetrag.BETRAG)).ToList();
                    }
                    else if (liZuBeList.Count == 1)
                    {
                        // Case 1, exactly one personal account. Its lines are summed and flagged
                        // "Skip". Sorting by account number, highest first, puts a personal line
                        // first. For example, customer 10000 at 119 with revenue at -100 and tax
                        // at -19 gives a first line of 119 on the customer. The other two lines
                        // are booked against the customer.
                        fall = 1;
                        for (int i = 0; i < liSammelbuchung.Count; i++)
                        {
                            if (Convert.ToUInt64(liSammelbuchung[i].KONTO) > faktoren.NeuBisSachkonten)
                            {
                                beznfix = beznfix + liSammelbuchung[i].BETRAG;
                                liSammelbuchung[i].BU_FREIESFELD12 = "Skip";
                            }
                        }

                        // OrderByDescending is stable, so lines with equal account numbers keep
                        // their file order.
                        liSammelbuchung = liSammelbuchung.OrderByDescending(maxKonto => Convert.ToUInt64(maxKonto.KONTO)).ToList();
                    }
                    else
                    {
                        // Case 2, several personal accounts. Every line is booked against the
                        // clearing account, and the sum and "Skip" flags do not affect the output.
                        fall = 2;
                        for (int i = 0; i < liSammelbuchung.Count; i++)
                        {
                            if (Convert.ToUInt64(liSammelbuchung[i].KONTO) > faktoren.NeuBisSachkonten)
                            {
                                beznfix = beznfix + liSammelbuchung[i].BETRAG;
                                liSammelbuchung[i].BU_FREIESFELD12 = "Skip";
                            }
                        }

                        liSammelbuchung = liSammelbuchung.OrderByDescending(maxKonto => Convert.ToUInt64(maxKonto.KONTO)).ToList();
                    }

                    int haben = 0;
                    int soll = 0;
                    for (int i = 0; i < liSammelbuchung.Count; i++)
                    {
                        if (liSammelbuchung[i].BetragSoll != 0)
                        {
                            soll = soll + 1;
                        }
                        else if (liSammelbuchung[i].BetragHaben != 0)
                        {
                            haben = haben + 1;
                        }
                    }

                    // toskonto and toskontok are taken from the first line of each document. They
                    // serve as contra account and contra sub-account for that document's later
                    // lines.
                    string toskonto = "";
                    string toskontok = "";
                    for (int i = 0; i < liSammelbuchung.Count; i++)
                    {
                        if (fall == 0)
                        {
                            if (i == 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                // The first line of a case-0 document gets "A" as its contra
                                // account, and its cost centres and contra sub-account are
                                // cleared. The remaining lines point to this line's account and
                                // sub-account.
                                buchung.GEGENKONTO = "A";
                                buchung.KOST1 = string.Empty;
                                buchung.KOST2 = string.Empty;
                                buchung.GKOST1 = string.Empty;
                                buchung.GKOST2 = string.Empty;
                                buchung.UKONTO_GKONTO = string.Empty;
                                toskonto = buchung.KONTO;
                                toskontok = buchung.UKONTO_KONTO;
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            else if (i > 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                buchung.GEGENKONTO = toskonto;
                                buchung.UKONTO_GKONTO = toskontok;
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                        else if (fall == 1)
                        {
                            if (i == 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                toskonto = buchung.KONTO;
                                toskontok = buchung.UKONTO_KONTO;
                                string gegenkonto = buchung.GEGENKONTO;
                                // Unlike case 0, where the first line gets "A", the contra account
                                // of the first line is emptied here.
                                buchung.GEGENKONTO = string.Empty;
                                buchung.KOST1 = string.Empty;
                                buchung.KOST2 = string.Empty;
                                buchung.GKOST1 = string.Empty;
                                buchung.GKOST2 = string.Empty;
                                buchung.UKONTO_GKONTO = string.Empty;
                                // The first line carries the sum of all personal-account lines,
                                // rounded to 2 places. Its own amount is replaced.
                                buchung.BETRAG = Math.Round(beznfix,2);
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            else if (i > 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                // Lines on the personal account are already included in the sum on
                                // the first line, so they are not written again.
                                if (buchung.BU_FREIESFELD12 == "Skip")
                                {

                                }
                                else
                                {
                                    // G/L lines of a case-1 document point to the personal account
                                    // of the first line. For example, revenue -100 and tax -19
                                    // both get the customer as contra account.
                                    buchung.GEGENKONTO = toskonto;
                                    buchung.UKONTO_GKONTO = toskontok;
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                        }
                        else if (fall == 2)
                        {
                            if (i == 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                // Both branches of case 2 do the same thing, so the order of the
                                // lines does not change the output.
                                buchung.GEGENKONTO = faktoren.NeuSkrVerrechnungsKonto.ToString();
                                buchung.UKONTO_GKONTO = string.Empty;
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                            else if (i > 0)
                            {
                                buchung = new Buchung(liSammelbuchung[i]);
                                buchung.GEGENKONTO = faktoren.NeuSkrVerrechnungsKonto.ToString();
                                buchung.UKONTO_GKONTO = string.Empty;
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds G/L balances per company code and account from the balance-list lines. Columns
        /// used: 0 = client, 1 = company code, 2 = year, 3 = period, 4 = account, 5 = sign, 6 =
        /// opening balance, 7 = balance, 8 = currency. Lines with a year below 2000 are ignored.
        /// </summary>
        private void SaldenSachkonten(List<string> listeOriginalSaldenlisteSachkonten, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // en-US parsing makes "." the decimal separator for the balance columns.
            System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            // All lines are parsed before any balance is built, because the lines of one account
            // may be spread across the file and across several balance files.
            List<SapSusa> listSapSusa = new List<SapSusa>();
            // i runs from 0 over the combined lines of all G/L balance files.
            for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count; i++)
            {
                string[] tDataArray;

                try
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }
                catch (Exception e2)
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }

                if (tDataArray.Length == 1)
                {
                    tDataArray = null;
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteSachkonten[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;
                }

                // wenn keine gültige Sachkontonummer, wird datensatz übersprungen
                SapSusa fibu = new SapSusa();
                // The raw list still contains the header lines. They drop out here because their
                // first column is not an integer.
                if (long.TryParse(tDataArray[0] , out long bukrs))
                {
                    // Only years from 2000 on are used here, while the company-code scan in
                    // DatenEinlesen accepted any year of at least 1. A company code seen only in
                    // earlier years is still looped over below but yields no balances. A
                    // non-numeric year throws, and this method has no catch.
                    if (Convert.ToInt64(tDataArray[2]) >= 2000)
                    {
                        fibu.Mandant = Convert.ToInt64(tDataArray[0]);
                        fibu.Buchungskreis = Convert.ToInt32(tDataArray[1]);
                        fibu.Wj = Convert.ToInt64(tDataArray[2]);
                        fibu.Periode = Convert.ToInt32(tDataArray[3]);
                        fibu.Konto = Convert.ToInt64(tDataArray[4]);
                        // Column 5 is stored but not used for the sign. The sign of both amounts
                        // comes only from a minus inside columns 6 and 7.
                        fibu.Vorzeichen = tDataArray[5];
                        string eroeffnungssaldotrennzeichen = "";
                        // A minus anywhere in the field makes the value credit (negative). The
                        // number is then parsed without the minus, using en-US.
                        if (tDataArray[6].Contains("-"))
                        {
                            eroeffnungssaldotrennzeichen = "H";
                        }
                        else
                        {
                            eroeffnungssaldotrennzeichen = "S";
                        }

                        // Example: "1,250.00-" is marked H, parsed as 1250 and stored as -1250.
                        fibu.EbSaldo = Convert.ToDouble(tDataArray[6].Replace("-", ""), enUS);
                        if (eroeffnungssaldotrennzeichen == "H")
                        {
                            fibu.EbSaldo = fibu.EbSaldo * -1;
                        }

                        string periodensaldotrennzeichen = "";
                        if (tDataArray[7].Contains("-"))
                        {
                            periodensaldotrennzeichen = "H";
                        }
                        else
                        {
                            periodensaldotrennzeichen = "S";
                        }

                        fibu.Saldoperiode = Convert.ToDouble(tDataArray[7].Replace("-", ""), enUS);
                        if (periodensaldotrennzeichen == "H")
                        {
                            fibu.Saldoperiode = fibu.Saldoperiode * -1;
                        }

                        // The currency is kept on the parsed line but not copied into the balance.
                        fibu.Waehrung = tDataArray[8];
                        listSapSusa.Add(fibu);
                    }
                }
            }
            // Lines are grouped by account only. Each group may hold lines from several company
            // codes and periods, and the filter on currentBukrs below keeps just one company code.
            var sortiertneufibu = from position in listSapSusa
                                  group position by position.Konto into Group
                                  select Group;

            // Company codes form the outer loop, so each account can yield one balance per company
            // code, in the text order of listeOriginalBuchungskreise.
            for (int j = 0; j < listeOriginalBuchungskreise.Count; j++)
            {
                // The company codes were normalised to plain integers. Buchungskreis.ToString()
                // compares equal only in that same form, without leading zeros.
                string currentBukrs = listeOriginalBuchungskreise[j].Split(' ').ElementAt(0);

                foreach (var saldenlisteReadSachkonten in sortiertneufibu)
                {
                    // A fresh Saldo and Buchung are built for every pair of company code and
                    // account, so no value carries over between pairs.
                    Saldo saldenSachkonto = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto ukonto = new Unterkonto();

                    saldenSachkonto.MANDANT = faktoren.MandantNummerNeu;
                    // Balances are dated at the fiscal-year end, while the opening postings below
                    // use WjBeginn.
                    saldenSachkonto.BUCHUNGSDATUMTAG = faktoren.WjEnde;
                    saldenSachkonto.Gegenkonto = faktoren.NeuSkrVerrechnungsKonto;

                    List<SapSusa> grpXFibu = new List<SapSusa>();
                    foreach (var item in saldenlisteReadSachkonten)
                    {
                        grpXFibu.Add(item);
                    }

                    for (int i = 0; i < grpXFibu.Count; i++)
                    {
                        // BuKr is set only from lines of the current company code. The
                        // check after the loop uses it to decide whether the account belongs to
                        // the current company code.
                        if (grpXFibu[i].Buchungskreis.ToString() == currentBukrs)
                        {
                            saldenSachkonto.BuKr = currentBukrs;
                            // AltKonto and BuKr are overwritten by each matching line. All lines
                            // of a group share the same account, so the result does not change.
                            saldenSachkonto.AltKonto = Convert.ToUInt64(grpXFibu[i].Konto).ToString();

                            // Only when SkipGrundSusaSachkonten is set are accounts that the skip
                            // list maps to 0 left out of the balances.
                            if (faktoren.SkipGrundSusaSachkonten)
                            {
                                saldenSachkonto.KONTO = kontenrahmen.SkipKontoCheckNeu(saldenSachkonto.AltKonto);

                                // continue moves on to the next line before any amount or opening
                                // balance is taken. An account whose lines are all skipped keeps
                                // zero balances and is therefore not written below.
                                if (Convert.ToUInt64(saldenSachkonto.KONTO) == 0)
                                {
                                    continue;
                                }
                            }

                            // KONTO is recomputed from AltKonto after the skip test, so
                            // SkipKontoCheckNeu decides only whether the line is skipped.
                            saldenSachkonto.KONTO = kontenrahmen.KonverterKonto(saldenSachkonto.AltKonto, faktoren.KrWechselAktiv);

                            string[] unterkontoSplit = saldenSachkonto.KONTO.Split('.');
                            if (unterkontoSplit.Length > 1)
                            {
                                // The sub-account part is dropped, so balances are kept on the
                                // main account only.
                                saldenSachkonto.KONTO = unterkontoSplit[0];
                            }

                            saldenSachkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(saldenSachkonto.KONTO), saldenSachkonto.AltKonto, faktoren);

                            
                            // The per-period movement is the line's balance minus its own opening
                            // balance. For example, an opening balance of 100 and a balance of 150
                            // give 50 on the debit side. The same calculation with a balance of 80
                            // gives 20 on the credit side. Several lines for the same period add
                            // up.
                            if (saldenSachkonto.EbSaldo == 0) saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                            if (grpXFibu[i].Periode == 1)
                            {
                                // Every line carries the opening balance of the whole account, so
                                // the line above takes it from any line while EbSaldo is still
                                // zero, also without a period-1 line; the period-1 line sets it
                                // again.
                                saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - saldenSachkonto.EbSaldo,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben01 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll01 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 2)
                            {
                                // From period 2 on, the opening balance is read from the line
                                // itself rather than from saldenSachkonto, so the result does not
                                // depend on which line was handled first.
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben02 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll02 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 3)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben03 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll03 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 4)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben04 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll04 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 5)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben05 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll05 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 6)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben06 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll06 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 7)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben07 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll07 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 8)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben08 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll08 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 9)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben09 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll09 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 10)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben10 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll10 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 11)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden, 2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben11 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll11 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 12)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben12 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll12 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 13)
                            {
                                // Periods 13 to 15 are collected in their own fields first and
                                // folded into period 12 after the loop.
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben13 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll13 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 14)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben14 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll14 += pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 15)
                            {
                                // A period outside 1 to 15 adds no movement; such a line can only
                                // supply the opening balance through the check above the branches.
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben15 += pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll15 += pBt;
                                }
                            }
                        }
                    }

                    // 13-15 in Periode 12 zusammenfassen
                    saldenSachkonto.Soll12 = Math.Round(saldenSachkonto.Soll12 + saldenSachkonto.Soll13 + saldenSachkonto.Soll14 + saldenSachkonto.Soll15, 2);
                    saldenSachkonto.Soll13 = 0;
                    saldenSachkonto.Soll14 = 0;
                    saldenSachkonto.Soll15 = 0;
                    saldenSachkonto.Haben12 = Math.Round(saldenSachkonto.Haben12 + saldenSachkonto.Haben13 + saldenSachkonto.Haben14 + saldenSachkonto.Haben15, 2);
                    saldenSachkonto.Haben13 = 0;
                    saldenSachkonto.Haben14 = 0;
                    saldenSachkonto.Haben15 = 0;


                    // Periods 13 to 15 have already been merged into period 12, so only periods 1
                    // to 12 are summed.
                    saldenSachkonto.JvkzSoll = Math.Round(saldenSachkonto.Soll01 + saldenSachkonto.Soll02 + saldenSachkonto.Soll03 + saldenSachkonto.Soll04 +
                        saldenSachkonto.Soll05 + saldenSachkonto.Soll06 + saldenSachkonto.Soll07 + saldenSachkonto.Soll08 + saldenSachkonto.Soll09 + saldenSachkonto.Soll10 +
                        saldenSachkonto.Soll11 + saldenSachkonto.Soll12,2);

                    saldenSachkonto.JvkZHaben = Math.Round(saldenSachkonto.Haben01 + saldenSachkonto.Haben02 + saldenSachkonto.Haben03 + saldenSachkonto.Haben04 +
                        saldenSachkonto.Haben05 + saldenSachkonto.Haben06 + saldenSachkonto.Haben07 + saldenSachkonto.Haben08 + saldenSachkonto.Haben09 + saldenSachkonto.Haben10 +
                        saldenSachkonto.Haben11 + saldenSachkonto.Haben12,2);

                    // JahrBewegung is the year's debit minus credit, e.g. 70 - 20 = 50.
                    saldenSachkonto.JahrBewegung = Math.Round(saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    // Example: an opening balance of 100, debit of 70 and credit of 20 give a
                    // closing balance of 150.
                    saldenSachkonto.EndSaldo = Math.Round(saldenSachkonto.EbSaldo + saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    string toskontobez = string.Empty;

                    // KONTO stays empty when no line of this group belongs to the current company
                    // code, and BEZEICHNUNG is then left unset.
                    if (!string.IsNullOrEmpty(saldenSachkonto.KONTO))
                    {
                        if (dictKontenbeschriftungen.ContainsKey(saldenSachkonto.KONTO))
                        {
                            toskontobez = dictKontenbeschriftungen[saldenSachkonto.KONTO];
                        }
                        // A converted number without a label entry gets an empty description.
                        saldenSachkonto.BEZEICHNUNG = toskontobez;
                    }

                    saldenSachkonto.EbSaldo = saldenSachkonto.EbSaldo;
                    // The opening balance is split by sign into a debit or credit opening amount,
                    // always stored as a positive value.
                    if (saldenSachkonto.EbSaldo < 0)
                    {
                        saldenSachkonto.EbHaben = saldenSachkonto.EbSaldo * -1;
                    }
                    else
                    {
                        saldenSachkonto.EbSoll = saldenSachkonto.EbSaldo;
                    }

                    // Only groups with at least one line in the current company code pass this
                    // test; the others are dropped for this company code.
                    if (saldenSachkonto.BuKr == currentBukrs)
                    {
                        // Accounts whose opening and closing balances are both zero produce no
                        // balance line and no opening posting.
                        if (saldenSachkonto.EbSaldo != 0 || saldenSachkonto.EndSaldo != 0)
                        {
                            saldenSachkonto.TypKonto = "S";
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldenSachkonto);

                            // The opening-balance posting uses booking key 7 against the G/L
                            // opening-balance account.
                            if (saldenSachkonto.EbSaldo != 0 && faktoren.ChkBuchungen)
                            {
                                buchung.MANDANT = faktoren.MandantNummerNeu;
                                buchung.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                                // Month and year come from WjBeginn, parsed in the current
                                // culture.
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.AltKonto = saldenSachkonto.AltKonto;
                                buchung.KONTO = saldenSachkonto.KONTO;
                                buchung.KONTO = kontenrahmen.SkipKontoCheckNeu(buchung.AltKonto);

                                if (double.TryParse(buchung.KONTO, out double sachkontonr))
                                {
                                    if (Convert.ToDouble(buchung.KONTO) == 0)
                                    {
                                        // This skips only the opening posting. The balance line
                                        // has already been added.
                                        continue;
                                    }
                                }

                                // KONTO is set back from the balance after the skip test, so the
                                // posting carries the converted and extended account rather than
                                // the skip result.
                                buchung.KONTO = saldenSachkonto.KONTO;
                                buchung.BELEGDATUM = faktoren.WjBeginn;
                                // The document number is "SV_" followed by the converted account,
                                // e.g. "SV_140000".
                                buchung.BELEGNR = "SV_" + buchung.KONTO;
                                buchung.GEGENKONTO = faktoren.NeuSkrSvSach.ToString();
                                buchung.BUCHUNGSTEXT = "Saldovortrag";
                                // BETRAG keeps the sign of the opening balance, negative for a
                                // credit balance.
                                buchung.BETRAG = saldenSachkonto.EbSaldo;
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BUCHUNGSSL = "7";
                                buchung.TypKonto = "S";
                                // Including j, the company-code index, keeps the opening postings
                                // of one account separate per company code when Einzelbuchungen
                                // groups by SortNumber.
                                buchung.SortNumber = j + "_" + buchung.KONTO + "_SV";
                                // BuKr holds the company code as text and is converted back to an
                                // int for the posting.
                                buchung.BUCHUNGSKREIS = Convert.ToInt32(saldenSachkonto.BuKr);
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                }
            }
            // OrderBy is stable, so balances of the same account from different company codes end
            // up next to each other, in company-code order.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
        }

        /// <summary>
        /// Customer balances. Columns used: 0 = client, 1 = account, 2 = company code, 3 = year, 4
        /// = period, 5 = opening balance, 6 = balance, 7 = currency. There is no sign column. KONTO
        /// gets the customer prefix so that it matches the master-data labels.
        /// </summary>
        private void SaldenDebitoren(List<string> listeOriginalSaldenlisteDebitoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same three-step parsing as for G/L balances, applied to the customer column layout.
            System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            List<SapSusa> listSapSusa = new List<SapSusa>();
            // i runs over the combined lines of all customer balance files, header lines included.
            for (int i = 0; i < listeOriginalSaldenlisteDebitoren.Count; i++)
            {
                string[] tDataArray;

                try
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }
                catch (Exception e2)
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }

                if (tDataArray.Length == 1)
                {
                    tDataArray = null;
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteDebitoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;
                }

                // wenn keine gültige Sachkontonummer, wird datensatz übersprungen
                SapSusa fibu = new SapSusa();
                // Header lines drop out here because their column 0 is not an integer.
                if (long.TryParse(tDataArray[0], out long bukrs))
                {
                    // This is the year column the scan in DatenEinlesen converted and discarded. A
                    // non-numeric year that stopped that scan throws again here, because this
                    // method has no catch.
                    if (Convert.ToInt64(tDataArray[3]) >= 2000)
                    {
                        fibu.Mandant = Convert.ToInt64(tDataArray[0]);
                        fibu.Buchungskreis = Convert.ToInt32(tDataArray[2]);
                        fibu.Wj = Convert.ToInt64(tDataArray[3]);
                        fibu.Periode = Convert.ToInt32(tDataArray[4]);
                        // The account is in column 1 and the company code in column 2, unlike the
                        // G/L layout, where they are in 4 and 1.
                        fibu.Konto = Convert.ToInt64(tDataArray[1]);
                        // Customer lines have no sign column, so Vorzeichen is left empty.
                        fibu.Vorzeichen = "";
                        string eroeffnungssaldotrennzeichen = "";
                        if (tDataArray[5].Contains("-"))
                        {
                            eroeffnungssaldotrennzeichen = "H";
                        }
                        else
                        {
                            eroeffnungssaldotrennzeichen = "S";
                        }

                        // Example: "300.00-" becomes -300.
                        fibu.EbSaldo = Convert.ToDouble(tDataArray[5].Replace("-", ""), enUS);
                        if (eroeffnungssaldotrennzeichen == "H")
                        {
                            fibu.EbSaldo = fibu.EbSaldo * -1;
                        }

                        string periodensaldotrennzeichen = "";
                        if (tDataArray[6].Contains("-"))
                        {
                            periodensaldotrennzeichen = "H";
                        }
                        else
                        {
                            periodensaldotrennzeichen = "S";
                        }

                        fibu.Saldoperiode = Convert.ToDouble(tDataArray[6].Replace("-", ""), enUS);
                        if (periodensaldotrennzeichen == "H")
                        {
                            fibu.Saldoperiode = fibu.Saldoperiode * -1;
                        }

                        fibu.Waehrung = tDataArray[7];
                        listSapSusa.Add(fibu);
                    }
                }
            }
            var sortiertneufibu = from position in listSapSusa
                                  group position by position.Konto into Group
                                  select Group;

            // Customer balances are built only for company codes from the G/L balance list. A
            // company code that appears only in customer lines is never looped over.
            for (int j = 0; j < listeOriginalBuchungskreise.Count; j++)
            {
                string currentBukrs = listeOriginalBuchungskreise[j].Split(' ').ElementAt(0);

                foreach (var saldenlisteReadSachkonten in sortiertneufibu)
                {
                    Saldo saldenSachkonto = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto ukonto = new Unterkonto();

                    saldenSachkonto.MANDANT = faktoren.MandantNummerNeu;
                    saldenSachkonto.BUCHUNGSDATUMTAG = faktoren.WjEnde;
                    saldenSachkonto.Gegenkonto = faktoren.NeuSkrVerrechnungsKonto;

                    List<SapSusa> grpXFibu = new List<SapSusa>();
                    foreach (var item in saldenlisteReadSachkonten)
                    {
                        grpXFibu.Add(item);
                    }

                    for (int i = 0; i < grpXFibu.Count; i++)
                    {
                        // Unlike the G/L balances, the skip list is not consulted here.
                        if (grpXFibu[i].Buchungskreis.ToString() == currentBukrs)
                        {
                            saldenSachkonto.BuKr = currentBukrs;
                            // Konto is already a long, so its text has no leading zeros.
                            saldenSachkonto.AltKonto = grpXFibu[i].Konto.ToString();
                            saldenSachkonto.KONTO = kontenrahmen.KonverterKonto(saldenSachkonto.AltKonto, faktoren.KrWechselAktiv);

                            string[] unterkontoSplit = saldenSachkonto.KONTO.Split('.');
                            if (unterkontoSplit.Length > 1)
                            {
                                saldenSachkonto.KONTO = unterkontoSplit[0];
                            }

                            saldenSachkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(saldenSachkonto.KONTO), saldenSachkonto.AltKonto, faktoren);
                            // Adding the prefix after the number is extended gives the same key
                            // Debitoren used for labels, so the lookup below finds the customer's
                            // name.
                            saldenSachkonto.KONTO = faktoren.PraefixDebitor + saldenSachkonto.KONTO;

                            if (saldenSachkonto.EbSaldo == 0) saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                            if (grpXFibu[i].Periode == 1)
                            {
                                // The period fields are assigned, not added. A second line for the
                                // same period replaces the first.
                                saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - saldenSachkonto.EbSaldo,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben01 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll01 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 2)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben02 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll02 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 3)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben03 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll03 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 4)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben04 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll04 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 5)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben05 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll05 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 6)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben06 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll06 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 7)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben07 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll07 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 8)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben08 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll08 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 9)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben09 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll09 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 10)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben10 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll10 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 11)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben11 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll11 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 12)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben12 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll12 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 13)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben13 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll13 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 14)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben14 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll14 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 15)
                            {
                                // A period outside 1 to 15 sets no period field; such a line can
                                // only supply the opening balance through the check above the
                                // branches.
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben15 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll15 = pBt;
                                }
                            }
                        }
                    }

                    // For customers, periods 13 to 15 stay separate and are included in the annual
                    // totals.
                    saldenSachkonto.JvkzSoll = Math.Round(saldenSachkonto.Soll01 + saldenSachkonto.Soll02 + saldenSachkonto.Soll03 + saldenSachkonto.Soll04 +
                        saldenSachkonto.Soll05 + saldenSachkonto.Soll06 + saldenSachkonto.Soll07 + saldenSachkonto.Soll08 + saldenSachkonto.Soll09 + saldenSachkonto.Soll10 +
                        saldenSachkonto.Soll11 + saldenSachkonto.Soll12 + saldenSachkonto.Soll13 + saldenSachkonto.Soll14 + saldenSachkonto.Soll15,2);

                    saldenSachkonto.JvkZHaben = Math.Round(saldenSachkonto.Haben01 + saldenSachkonto.Haben02 + saldenSachkonto.Haben03 + saldenSachkonto.Haben04 +
                        saldenSachkonto.Haben05 + saldenSachkonto.Haben06 + saldenSachkonto.Haben07 + saldenSachkonto.Haben08 + saldenSachkonto.Haben09 + saldenSachkonto.Haben10 +
                        saldenSachkonto.Haben11 + saldenSachkonto.Haben12 + saldenSachkonto.Haben13 + saldenSachkonto.Haben14 + saldenSachkonto.Haben15,2);

                    // Unlike the G/L balances, JahrBewegung here includes periods 13 to 15.
                    saldenSachkonto.JahrBewegung = Math.Round(saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    // Example: an opening balance of -500, debit 300 and credit 100 give a closing
                    // balance of -300.
                    saldenSachkonto.EndSaldo = Math.Round(saldenSachkonto.EbSaldo + saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    string toskontobez = string.Empty;

                    if (!string.IsNullOrEmpty(saldenSachkonto.KONTO))
                    {
                        if (dictKontenbeschriftungen.ContainsKey(saldenSachkonto.KONTO))
                        {
                            toskontobez = dictKontenbeschriftungen[saldenSachkonto.KONTO];
                        }
                        // Without a master record for this customer the description is empty.
                        saldenSachkonto.BEZEICHNUNG = toskontobez;
                    }

                    saldenSachkonto.EbSaldo = saldenSachkonto.EbSaldo;
                    // EbHaben holds the credit opening amount as a positive value, so -500 becomes
                    // 500.
                    if (saldenSachkonto.EbSaldo < 0)
                    {
                        saldenSachkonto.EbHaben = saldenSachkonto.EbSaldo * -1;
                    }
                    else
                    {
                        saldenSachkonto.EbSoll = saldenSachkonto.EbSaldo;
                    }

                    // Only groups with a line in the current company code are written for it.
                    if (saldenSachkonto.BuKr == currentBukrs)
                    {
                        if (saldenSachkonto.EbSaldo != 0 || saldenSachkonto.EndSaldo != 0)
                        {
                            saldenSachkonto.TypKonto = "D";
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldenSachkonto);

                            // Opening postings are created only when bookings are selected and the
                            // opening balance is not zero.
                            if (saldenSachkonto.EbSaldo != 0 && faktoren.ChkBuchungen)
                            {
                                buchung.MANDANT = faktoren.MandantNummerNeu;
                                buchung.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                // KONTO already carries the customer prefix, so the posting uses
                                // the same prefixed number as the balance.
                                buchung.KONTO = saldenSachkonto.KONTO;
                                buchung.AltKonto = saldenSachkonto.AltKonto;
                                buchung.BELEGDATUM = faktoren.WjBeginn;
                                // The document number is "SV_" followed by the prefixed customer
                                // number.
                                buchung.BELEGNR = "SV_" + buchung.KONTO;
                                // The opening posting goes against the customer opening-balance
                                // account.
                                buchung.GEGENKONTO = faktoren.NeuSkrSvDeb.ToString();
                                buchung.BUCHUNGSTEXT = "Saldovortrag";
                                buchung.BETRAG = saldenSachkonto.EbSaldo;
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BUCHUNGSSL = "7";
                                buchung.TypKonto = "D";
                                // j, the company-code index, keeps the opening postings of one
                                // customer separate per company code.
                                buchung.SortNumber = j + "_" + buchung.KONTO + "_SV";
                                buchung.BUCHUNGSKREIS = Convert.ToInt32(saldenSachkonto.BuKr);
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                }
            }
            // The sort parses the prefixed KONTO, so the customer prefix must consist of digits.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
        }

        /// <summary>
        /// Vendor balances use the same column layout as customer balances. KONTO gets the vendor
        /// prefix, PraefixKreditorK.
        /// </summary>
        private void SaldenKreditoren(List<string> listeOriginalSaldenlisteKreditoren, List<string> listeOriginalBuchungskreise, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same parsing and column layout as SaldenDebitoren, applied to the raw vendor lines.
            System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            List<SapSusa> listSapSusa = new List<SapSusa>();
            // i runs over the combined lines of all vendor balance files, header lines included.
            for (int i = 0; i < listeOriginalSaldenlisteKreditoren.Count; i++)
            {
                string[] tDataArray;

                try
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }
                catch (Exception e2)
                {
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { "\t" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = false;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;

                    if (tDataArray == null)
                    {
                        continue;
                    }

                    for (int k = 0; k < tDataArray.Length; k++)
                    {
                        tDataArray[k] = tDataArray[k]?.Replace("\"", "");
                    }
                }

                if (tDataArray.Length == 1)
                {
                    tDataArray = null;
                    StringReader textStringReader = new StringReader(listeOriginalSaldenlisteKreditoren[i]);
                    Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new TextFieldParser(textStringReader);
                    tfp.Delimiters = new string[] { ";" };
                    tfp.TextFieldType = FieldType.Delimited;
                    tfp.HasFieldsEnclosedInQuotes = true;
                    tDataArray = tfp.ReadFields();
                    tfp.Dispose();
                    textStringReader.Dispose();
                    textStringReader = null;
                }

                // wenn keine gültige Sachkontonummer, wird datensatz übersprungen
                SapSusa fibu = new SapSusa();
                // Header lines fail the integer test on column 0 and add nothing.
                if (long.TryParse(tDataArray[0] , out long bukrs))
                {
                    // A non-numeric year throws here; this method has no catch, so the exception
                    // reaches the caller of DatenEinlesen.
                    if (Convert.ToInt64(tDataArray[3]) >= 2000)
                    {
                        fibu.Mandant = Convert.ToInt64(tDataArray[0]);
                        fibu.Buchungskreis = Convert.ToInt32(tDataArray[2]);
                        fibu.Wj = Convert.ToInt64(tDataArray[3]);
                        fibu.Periode = Convert.ToInt32(tDataArray[4]);
                        // The vendor number is in column 1 and the company code in column 2.
                        fibu.Konto = Convert.ToInt64(tDataArray[1]);
                        // Vendor lines have no sign column either; Vorzeichen stays empty.
                        fibu.Vorzeichen = "";
                        string eroeffnungssaldotrennzeichen = "";
                        if (tDataArray[5].Contains("-"))
                        {
                            eroeffnungssaldotrennzeichen = "H";
                        }
                        else
                        {
                            eroeffnungssaldotrennzeichen = "S";
                        }

                        // Example: "2,000.00-" becomes -2000.
                        fibu.EbSaldo = Convert.ToDouble(tDataArray[5].Replace("-", ""), enUS);
                        if (eroeffnungssaldotrennzeichen == "H")
                        {
                            fibu.EbSaldo = fibu.EbSaldo * -1;
                        }

                        string periodensaldotrennzeichen = "";
                        if (tDataArray[6].Contains("-"))
                        {
                            periodensaldotrennzeichen = "H";
                        }
                        else
                        {
                            periodensaldotrennzeichen = "S";
                        }

                        fibu.Saldoperiode = Convert.ToDouble(tDataArray[6].Replace("-", ""), enUS);
                        if (periodensaldotrennzeichen == "H")
                        {
                            fibu.Saldoperiode = fibu.Saldoperiode * -1;
                        }

                        fibu.Waehrung = tDataArray[7];
                        listSapSusa.Add(fibu);
                    }
                }
            }
            var sortiertneufibu = from position in listSapSusa
                                  group position by position.Konto into Group
                                  select Group;

            // Like customer balances, vendor balances exist only for company codes taken from the
            // G/L balance list.
            for (int j = 0; j < listeOriginalBuchungskreise.Count; j++)
            {
                string currentBukrs = listeOriginalBuchungskreise[j].Split(' ').ElementAt(0);

                foreach (var saldenlisteReadSachkonten in sortiertneufibu)
                {
                    Saldo saldenSachkonto = new Saldo();
                    Buchung buchung = new Buchung();
                    Unterkonto ukonto = new Unterkonto();

                    saldenSachkonto.MANDANT = faktoren.MandantNummerNeu;
                    saldenSachkonto.BUCHUNGSDATUMTAG = faktoren.WjEnde;
                    saldenSachkonto.Gegenkonto = faktoren.NeuSkrVerrechnungsKonto;

                    List<SapSusa> grpXFibu = new List<SapSusa>();
                    foreach (var item in saldenlisteReadSachkonten)
                    {
                        grpXFibu.Add(item);
                    }

                    for (int i = 0; i < grpXFibu.Count; i++)
                    {
                        // The skip list is not consulted for vendor balances.
                        if (grpXFibu[i].Buchungskreis.ToString() == currentBukrs)
                        {
                            saldenSachkonto.BuKr = currentBukrs;
                            // Konto is a long, so AltKonto has no leading zeros.
                            saldenSachkonto.AltKonto = grpXFibu[i].Konto.ToString();
                            saldenSachkonto.KONTO = kontenrahmen.KonverterKonto(saldenSachkonto.AltKonto, faktoren.KrWechselAktiv);

                            string[] unterkontoSplit = saldenSachkonto.KONTO.Split('.');
                            if (unterkontoSplit.Length > 1)
                            {
                                saldenSachkonto.KONTO = unterkontoSplit[0];
                            }

                            saldenSachkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(saldenSachkonto.KONTO), saldenSachkonto.AltKonto, faktoren);
                            // The prefix is added after the extension, so KONTO equals the key
                            // Kreditoren used for labels.
                            saldenSachkonto.KONTO = faktoren.PraefixKreditorK + saldenSachkonto.KONTO;

                            // As for customers, each period value is assigned. The last line for a
                            // period wins.
                            if (saldenSachkonto.EbSaldo == 0) saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                            if (grpXFibu[i].Periode == 1)
                            {
                                saldenSachkonto.EbSaldo = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - saldenSachkonto.EbSaldo,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben01 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll01 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 2)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben02 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll02 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 3)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben03 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll03 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 4)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben04 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll04 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 5)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben05 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll05 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 6)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben06 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll06 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 7)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben07 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll07 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 8)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben08 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll08 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 9)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben09 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll09 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 10)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben10 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll10 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 11)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben11 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll11 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 12)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben12 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll12 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 13)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben13 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll13 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 14)
                            {
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben14 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll14 = pBt;
                                }
                            }
                            else if (grpXFibu[i].Periode == 15)
                            {
                                // A period outside 1 to 15 sets no period field; such a line can
                                // only supply the opening balance through the check above the
                                // branches.
                                double befEbSalden = grpXFibu[i].EbSaldo;
                                double pBt = Math.Round(grpXFibu[i].Saldoperiode - befEbSalden,2);
                                if (pBt < 0)
                                {
                                    saldenSachkonto.Haben15 = pBt * -1;
                                }
                                else
                                {
                                    saldenSachkonto.Soll15 = pBt;
                                }
                            }
                        }
                    }

                    // Periods 13 to 15 are included in the vendor annual totals without being
                    // merged into period 12.
                    saldenSachkonto.JvkzSoll = Math.Round(saldenSachkonto.Soll01 + saldenSachkonto.Soll02 + saldenSachkonto.Soll03 + saldenSachkonto.Soll04 +
                        saldenSachkonto.Soll05 + saldenSachkonto.Soll06 + saldenSachkonto.Soll07 + saldenSachkonto.Soll08 + saldenSachkonto.Soll09 + saldenSachkonto.Soll10 +
                        saldenSachkonto.Soll11 + saldenSachkonto.Soll12 + saldenSachkonto.Soll13 + saldenSachkonto.Soll14 + saldenSachkonto.Soll15,2);

                    saldenSachkonto.JvkZHaben = Math.Round(saldenSachkonto.Haben01 + saldenSachkonto.Haben02 + saldenSachkonto.Haben03 + saldenSachkonto.Haben04 +
                        saldenSachkonto.Haben05 + saldenSachkonto.Haben06 + saldenSachkonto.Haben07 + saldenSachkonto.Haben08 + saldenSachkonto.Haben09 + saldenSachkonto.Haben10 +
                        saldenSachkonto.Haben11 + saldenSachkonto.Haben12 + saldenSachkonto.Haben13 + saldenSachkonto.Haben14 + saldenSachkonto.Haben15,2);

                    // JahrBewegung is debit minus credit over all fifteen periods.
                    saldenSachkonto.JahrBewegung = Math.Round(saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    // Example: an opening balance of -1000, debit 400 and credit 150 give a
                    // closing balance of -750.
                    saldenSachkonto.EndSaldo = Math.Round(saldenSachkonto.EbSaldo + saldenSachkonto.JvkzSoll - saldenSachkonto.JvkZHaben, 2);
                    string toskontobez = string.Empty;

                    if (!string.IsNullOrEmpty(saldenSachkonto.KONTO))
                    {
                        if (dictKontenbeschriftungen.ContainsKey(saldenSachkonto.KONTO))
                        {
                            toskontobez = dictKontenbeschriftungen[saldenSachkonto.KONTO];
                        }
                        // A vendor without a master record gets an empty description.
                        saldenSachkonto.BEZEICHNUNG = toskontobez;
                    }

                    saldenSachkonto.EbSaldo = saldenSachkonto.EbSaldo;
                    // A negative opening balance, e.g. -1000, is stored as EbHaben 1000; zero or a
                    // positive value goes to EbSoll.
                    if (saldenSachkonto.EbSaldo < 0)
                    {
                        saldenSachkonto.EbHaben = saldenSachkonto.EbSaldo * -1;
                    }
                    else
                    {
                        saldenSachkonto.EbSoll = saldenSachkonto.EbSaldo;
                    }

                    // Vendor groups without a line in the current company code are not written for
                    // it.
                    if (saldenSachkonto.BuKr == currentBukrs)
                    {
                        if (saldenSachkonto.EbSaldo != 0 || saldenSachkonto.EndSaldo != 0)
                        {
                            saldenSachkonto.TypKonto = "K";
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldenSachkonto);

                            // As for customers, an opening posting needs a nonzero opening balance
                            // and ChkBuchungen.
                            if (saldenSachkonto.EbSaldo != 0 && faktoren.ChkBuchungen)
                            {
                                buchung.MANDANT = faktoren.MandantNummerNeu;
                                buchung.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.KONTO = saldenSachkonto.KONTO;
                                buchung.AltKonto = saldenSachkonto.AltKonto;
                                buchung.BELEGDATUM = faktoren.WjBeginn;
                                // The document number is "SV_" followed by the prefixed vendor
                                // number.
                                buchung.BELEGNR = "SV_" + buchung.KONTO;
                                // The opening posting goes against the vendor opening-balance
                                // account.
                                buchung.GEGENKONTO = faktoren.NeuSkrSvKred.ToString();
                                buchung.BUCHUNGSTEXT = "Saldovortrag";
                                buchung.BETRAG = saldenSachkonto.EbSaldo;
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                                buchung.BUCHUNGSSL = "7";
                                buchung.TypKonto = "K";
                                // Including j keeps the opening postings of one vendor apart per
                                // company code when bookings are grouped by SortNumber.
                                buchung.SortNumber = j + "_" + buchung.KONTO + "_SV";
                                // BuKr is converted back to an int for the posting's company code.
                                buchung.BUCHUNGSKREIS = Convert.ToInt32(saldenSachkonto.BuKr);
                                thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                            }
                        }
                    }
                }
            }
            // The numeric sort includes the vendor prefix, which must consist of digits for
            // Convert.ToInt64 to succeed.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
        }
    }
}
