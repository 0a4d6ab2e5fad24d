/*
 * Turns a folder of semicolon-separated text tables, described by an index.xml, into the
 * converter's master records, balances and postings. MandantenstammAusWirtschaftsjahr works on its
 * own: it takes company name, place and fiscal year from index.xml, picks ledger numbers by
 * account name and measures person account lengths. DatenEinlesen drives the import:
 * DatenfelderErmitteln maps column names to positions, Verdichtungen1 and Verdichtungen2 derive a
 * person-to-ledger map from the postings, then the master and posting readers fill the shared
 * ThirdPartyProvidersImport. Because the person readers look up Dict_Verdichtung, the postings are
 * scanned before any master table is read.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Xml;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Globalization;
using System.Collections.Generic;
using System.Linq.Expressions;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for one export layout. Apart from encoding and three
    /// auto-properties, every property returns a constant, so every instance answers the host the
    /// same way. The one piece of state shared between methods is Dict_Verdichtung, which is filled
    /// from the postings and read by the person readers.
    /// </summary>
    class MicrosoftDynamicsDE : IThirdPartyProvider
    {
        #region Properties

        /// <summary>
        /// Encoding for every text table this class reads. It defaults to UTF-8 and is passed alike
        /// to File.ReadAllLines, StreamReader and Faktoren.PrepareData, so a table written in
        /// another code page must be announced here before any reading starts.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Fixed mode string. The posting reader of this class is the matching BSL 4 variant, which
        /// hands its finished list to Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung
        {
            get
            {
                return false;
            }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Each chk_ property returns a literal and keeps no state. The tables preset as enabled
        /// and checked here (postings, debtors, ledger, creditors, ledger accounts, balance lists)
        /// are those DatenEinlesen has readers for; that method chooses which to read through the
        /// faktoren.Chk_ flags, not through these properties.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Buchungen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Mandant_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Mandant is the one pair that is preset as checked while reporting not enabled.
        /// </summary>
        public bool chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_OpListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;
            }
        }

        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// Prefix constants: only the prepend option is reported as enabled, and neither prepend
        /// nor replace is preset. The readers below consult faktoren.Praefix_Personen_Voranstellen,
        /// Praefix_Debitor and Praefix_Kreditor, and they prepend by plain string concatenation.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Literal prefix values returned to the host for debtors and creditors; the readers in
        /// this class take their prefixes from faktoren.Praefix_Debitor and
        /// faktoren.Praefix_Kreditor.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 1;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 7;
            }
        }

        /// <summary>
        /// ToString is not overridden, so this yields the full namespace-qualified type name.
        /// Callers take Split('.').Last() of it to get the bare class name for Provider and for
        /// error reports.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }

        #endregion Properties

        /// <summary>
        /// Maps an old person account number, with any prefix, to the old ledger account it was
        /// posted against. Verdichtungen2 clears and refills it; Debitorenstamm and Kreditorenstamm
        /// read it by AltKonto to set VERDICHTKONTO. It lives on the instance, so a run without a
        /// postings file does not rebuild it and keeps what an earlier run on this instance left.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        #region Allgemein

        /// <summary>
        /// Accepts a set of file paths when one file is named sachposten.txt exactly, case aside,
        /// and any file's name contains index. Only the file name is compared, never its folder or
        /// content: paths ending in Sachposten.TXT and INDEX.XML give true, sachposten.txt alone
        /// gives false, and an empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool result = false;
            string vorgabe_Sachposten = "sachposten.txt";
            string vorgabe_Index = "index";
            bool chk_Sachposten = false;
            bool chk_Index = false;
            foreach (string itemName in FremdanbieterInfos)
            {
                FileInfo info = new FileInfo(itemName);
                if ((info.Name.ToLower().Equals(vorgabe_Sachposten)))
                    chk_Sachposten = true;

                if (info.Name.ToLower().Contains(vorgabe_Index))
                    chk_Index = true;
            }

            // The non-short-circuit & evaluates both flags; either one missing leaves result
            // false.
            if (chk_Sachposten & chk_Index)
                result = true;

            return result;
        }

        /// <summary>
        /// Names that SetControls accepts; the list is built anew on every call, so a caller may
        /// change it without affecting later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> result = new List<string>() { "Navision", "MicrosoftDynamicsDE" };

            return result;
        }

        /// <summary>
        /// Returns true only for an exact, case-sensitive match with one of the EmbeddedProvider
        /// names; null or any other spelling returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
                else
                    continue;
            }

            return result;
        }

        /// <summary>
        /// Builds the company record for one fiscal-year folder and returns it in a single-element
        /// list. Manual detection is checked first; then exactly one index.xml must lie under
        /// PathZeitraum. From it come company name, place and fiscal-year bounds; the ledger table
        /// yields account numbers for SkrParameter, and the debtor and creditor tables yield
        /// account lengths for Personen_Laengen. Failures return a record with Result false or an
        /// empty Mandantennummer, and a refusal at the length prompt returns a fresh
        /// Mandantenstamm.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> result = new List<Mandantenstamm>();
            FileInfo info;
            Analyse analyse = new Analyse();
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Only the manual mode asks Analyse to verify the folder and set Result; any other
            // ErkennungArt value assumes success and goes straight to reading.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
                mandantenstamm.Result = true;

            // On a failed check, an OK from ErrorResult returns at once with an empty
            // Mandantennummer; any other answer falls through to the end, where the same unfilled
            // record is still added and returned.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    result.Add(mandantenstamm);
                    return result;
                }
            }
            else
            {
                List<string> indexDateien = new List<string>();
                // Searches the whole tree for index.xml; Windows file name matching ignores case.
                // Two or more hits are reported through Error_AnzahlJahre_Result and end here.
                // Zero hits leave path null below, so both index.xml blocks are skipped and only
                // the table scans that follow run.
                indexDateien = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
                if (indexDateien.Count > 1)
                {
                    // Error_AnzahlJahre_Result receives the hit count and the bare class name; its
                    // return value is turned into a string and not kept, and the record goes back
                    // with Result false.
                    mandantenstamm.Error_AnzahlJahre_Result(indexDateien.Count, this.NameDerKlasse.Split('.').Last()).ToString();
                    indexDateien.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    result.Add(mandantenstamm);
                    return result;
                }
                else
                {
                    // A new Faktoren replaces the parameter, so the caller's object is left
                    // untouched. Only Path_Import is set, which is all DatenfelderErmitteln needs
                    // to locate index.xml and fill Dict_Sachkonten for the ledger scan below.
                    faktoren = new Faktoren();
                    ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                    faktoren.Path_Import = PathZeitraum;
                    DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                    string vorgabe_Debitor = "debitor.txt";
                    string vorgabe_Kreditor = "kreditor.txt";
                    string vorgabe_Sachkonto = "sachkonto.txt";

                    // The single hit; with no hit FirstOrDefault gives null and File.Exists
                    // answers false.
                    string path = indexDateien.FirstOrDefault();
                    if (File.Exists(path))
                    {
                        info = new FileInfo(path);
                        string dirName = info.Directory.Name;
                        List<string> FileAll = new List<string>();
                        XmlDocument docx = new XmlDocument();
                        docx.Load(info.FullName);
                        // Each DataSupplier element's inner XML is taken with every slash removed,
                        // so closing tags read like opening tags: for example <Name>A &amp;
                        // B</Name><Location>Town</Location> becomes <Name>A &amp;
                        // B<Name><Location>Town<Location>. InnerXml keeps the ampersand escaped as
                        // &amp;.
                        XmlNodeList nodesx = docx.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (var p = 0; p < nodesx.Count; p++)
                        {
                            FileAll.Add(nodesx[p].InnerXml.Replace(@"/", ""));
                        }

                        for (var p = 0; p < FileAll.Count; p++)
                        {
                            string[] separator = new string[] { "<Name>", "<Location>", "<Comment>" };
                            // Splitting on the three tag texts leaves the Name value at index 1
                            // and the Location value at index 3; the example yields empty, A &amp;
                            // B, empty, Town. The escaped ampersand is then replaced by und,
                            // giving A und B. Slashes inside the values themselves are removed by
                            // the earlier Replace, and with several DataSupplier elements the last
                            // one wins.
                            string[] items = FileAll[p].Split(separator, StringSplitOptions.None);
                            string _Mandant = items[1].Replace("&amp;", "und");
                            string _Ort = items[3];
                            mandantenstamm.Name1 = _Mandant;
                            mandantenstamm.Kurzbezeichnung = _Mandant;
                            mandantenstamm.Ort = _Ort;
                            // PathOriginalFibu is the folder that holds index.xml; the second pass
                            // below sets it again to the same value.
                            mandantenstamm.PathOriginalFibu = info.DirectoryName;
                            mandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    }

                    // A second pass over the same index.xml reads the fiscal-year bounds. A
                    // failure anywhere in it shows the exception message and leaves the bounds
                    // unset, but the table scans below still run.
                    if (File.Exists(path))
                    {
                        try
                        {
                            List<string> FileAll = new List<string>();
                            info = new FileInfo(path);
                            mandantenstamm.PathOriginalFibu = info.DirectoryName;
                            XmlDocument docx = new XmlDocument();
                            try
                            {
                                docx.Load(info.FullName);
                                // Collects every URL element's text and sorts it with the default
                                // string comparer. The sort decides which table's validity period
                                // is used, because only the first one found is kept. A load error
                                // here leaves the list empty and the period unset.
                                XmlNodeList nodesx = docx.DocumentElement.GetElementsByTagName("URL");
                                for (var p = 0; p < nodesx.Count; p++)
                                {
                                    FileAll.Add(nodesx[p].InnerXml);
                                }

                                FileAll = FileAll.OrderBy(q => q).ToList<string>();
                            }
                            catch (Exception)
                            {
                            }

                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> zeitraeume = new List<Zeitraum>();
                            XmlDocument doc5 = new XmlDocument();
                            doc5.Load(info.FullName);
                            // All Table elements at any depth under any Media element; each is
                            // matched against the sorted names by its own URL child.
                            XmlNodeList nodes5 = doc5.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                for (var p = 0; p < FileAll.Count; p++)
                                {
                                    foreach (XmlNode item in nodes5)
                                    {
                                        // For a table whose URL equals the current name, the first
                                        // Validity child that has both From and To becomes a
                                        // Zeitraum. A child missing either one makes
                                        // SelectSingleNode return null, InnerText throws, the
                                        // child is skipped and the next one is tried.
                                        if ((item.SelectSingleNode("URL").InnerText ?? "") == (FileAll[p] ?? ""))
                                        {
                                            XmlNode xmlNode = item.SelectSingleNode("Validity");
                                            if (xmlNode == null)
                                                continue;
                                            else
                                            {
                                                try
                                                {
                                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                                    {
                                                        zeitraum = new Zeitraum();
                                                        zeitraum.Datei = FileAll[p];
                                                        try
                                                        {
                                                            zeitraum.Anfang = nodeD.SelectSingleNode("From").InnerText;
                                                            zeitraum.Ende = nodeD.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception)
                                                        {
                                                            continue;
                                                        }
                                                        zeitraeume.Add(zeitraum);
                                                        break;
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }

                            List<string> zeitraumTexte = new List<string>();
                            // Only the first collected period is used: the loop adds one entry and
                            // breaks. With no period found, all fiscal-year fields stay unset.
                            if (zeitraeume.Count > 0)
                            {
                                foreach (Zeitraum zeitraum2 in zeitraeume)
                                {
                                    zeitraumTexte.Add(zeitraum2.Anfang + ";" + zeitraum2.Ende);
                                    break;
                                }
                                // Start and end were joined with a semicolon and are split again
                                // here, giving the start at index 0 and the end at index 1.
                                string[] zeitraumPruef = zeitraumTexte[0].Split(new char[]
                                {
                                    ';'
                                });

                                // The formats are parsed with de-DE, where the slash in a custom
                                // format stands for the culture's date separator, a dot, so
                                // dd/MM/yyyy matches 01.07.2022. Only the start date is tested;
                                // the end is read by the same positions as the start.
                                string[] formatst = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                                DateTime dateResult;
                                // A start that matches none of the formats is read as compact
                                // yyyyMMdd: 20220701 gives day 01 from position 6, month 07 from
                                // position 4, year 2022 from position 0, and WjBeginn 01.07.2022.
                                // A shorter value makes Substring throw and ends in the message
                                // box below.
                                if (!DateTime.TryParseExact(zeitraumPruef[0], formatst, new CultureInfo("de-DE"), DateTimeStyles.None, out dateResult))
                                {
                                    mandantenstamm.WjBeginnTag = zeitraumPruef[0].Substring(6, 2);
                                    mandantenstamm.WjBeginnMonat = zeitraumPruef[0].Substring(4, 2);
                                    mandantenstamm.WjBeginnJahr = zeitraumPruef[0].Substring(0, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEndeTag = zeitraumPruef[1].Substring(6, 2);
                                    mandantenstamm.WjEndeMonat = zeitraumPruef[1].Substring(4, 2);
                                    mandantenstamm.WjEndeJahr = zeitraumPruef[1].Substring(0, 4);
                                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                }
                                else
                                {
                                    // A matching start is taken apart by position as dd.MM.yyyy:
                                    // 01.07.2022 gives day 01, month 07, year 2022. Jahr follows
                                    // the start year, so a fiscal year from July 2022 to June 2023
                                    // is filed under 2022.
                                    mandantenstamm.WjBeginn = zeitraumPruef[0];
                                    mandantenstamm.WjBeginnTag = zeitraumPruef[0].Substring(0, 2);
                                    mandantenstamm.WjBeginnMonat = zeitraumPruef[0].Substring(3, 2);
                                    mandantenstamm.WjBeginnJahr = zeitraumPruef[0].Substring(6, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEnde = zeitraumPruef[1];
                                    mandantenstamm.WjEndeTag = zeitraumPruef[1].Substring(0, 2);
                                    mandantenstamm.WjEndeMonat = zeitraumPruef[1].Substring(3, 2);
                                    mandantenstamm.WjEndeJahr = zeitraumPruef[1].Substring(6, 4);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }
                    }

                    // Everything from here to the person-length check runs in one try. Any
                    // exception, such as a non-numeric account number or a line with too few
                    // fields, shows its message and skips the rest of it, including
                    // Personen_Laengen and the short-length prompt, and processing resumes at the
                    // dtb_mandant2.csv search.
                    try
                    {
                        List<string> sachkontoDateien = new List<string>();
                        List<string> sachkontoZeilen = new List<string>();
                        // Looks for sachkonto.txt anywhere under the folder, then for the spelling
                        // with a space before the extension; the first hit is the one read.
                        sachkontoDateien = Directory.EnumerateFiles(PathZeitraum, vorgabe_Sachkonto.Replace(" ", string.Empty).ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
                        if (sachkontoDateien.Count == 0)
                            sachkontoDateien = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();

                        if (sachkontoDateien.Count > 0)
                        {
                            // Column positions come from the index.xml mapping; without it the
                            // name is assumed in column 1 and the number in column 0. The key Nr.
                            // is checked after Nr, so if both were present the later lookup
                            // decides.
                            int nameResult = 1;
                            int nrResult = 0;
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int wert))
                                nameResult = wert;

                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int wert1))
                                nrResult = wert1;

                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out int wert2))
                                nrResult = wert2;

                            // Holders for the numbers of the accounts found by name below; a name
                            // that never matches leaves its holder as an empty string when it
                            // reaches SkrParameter.
                            string kontoBank = string.Empty;
                            string kontoFll = string.Empty;
                            string kontoGeldtransit = string.Empty;
                            string kontoKasse = string.Empty;
                            string kontoSoftware = string.Empty;
                            string kontoSvSachkonten = string.Empty;
                            string kontoVll = string.Empty;

                            // The whole ledger table is held in memory and scanned once per
                            // searched name; each scan starts at the top and stops at its first
                            // match.
                            sachkontoZeilen = File.ReadAllLines(sachkontoDateien[0], encoding).ToList<String>();
                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                // Every scan applies the same row filter: a row whose column 1,
                                // quotes removed and lower-cased, contains summe is a total row
                                // and is skipped, as are rows with more than two columns whose
                                // column 2 contains summe, ueberschrift, bis-summe or von-summe. A
                                // row with fewer than two columns makes ElementAt throw, which
                                // lands in the catch of the enclosing try.
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Plain quotes and German low and high quotes are stripped and
                                    // the name lower-cased before the prefix test, so Bank 1 and
                                    // „BANK“ both match bank, while Hausbank does not.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank")))
                                    {
                                        kontoBank = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        // Converting through Int64 drops leading zeros, so 01200
                                        // becomes 1200; a non-numeric number throws and abandons
                                        // all later scans through the catch of the enclosing try.
                                        kontoBank = Convert.ToString(Convert.ToInt64(kontoBank));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Second scan with the same filter: the first name beginning
                                    // with ford lul supplies kontoFll.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul")))
                                    {
                                        kontoFll = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoFll = Convert.ToString(Convert.ToInt64(kontoFll));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Third scan: the first name beginning with geldtransit
                                    // supplies kontoGeldtransit.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit")))
                                    {
                                        kontoGeldtransit = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoGeldtransit = Convert.ToString(Convert.ToInt64(kontoGeldtransit));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Fourth scan: the first name beginning with kasse supplies
                                    // kontoKasse; the quote removals after lower-casing find nothing
                                    // left to remove.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse")))
                                    {
                                        kontoKasse = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoKasse = Convert.ToString(Convert.ToInt64(kontoKasse));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Fifth scan: the first name beginning with entgelt erworb
                                    // konz supplies kontoSoftware.
                                    if (sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                    {
                                        kontoSoftware = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoSoftware = Convert.ToString(Convert.ToInt64(kontoSoftware));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                                                   {
                                    ';'
                                                                   }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Sixth scan writes kontoSoftware as well, so a name beginning with
                                    // edv-software, when present, replaces the value found by the
                                    // fifth scan.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software")))
                                    {
                                        kontoSoftware = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoSoftware = Convert.ToString(Convert.ToInt64(kontoSoftware));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Seventh scan: the first name beginning with
                                    // bilanzeroeffnungskonto supplies kontoSvSachkonten.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto")))
                                    {
                                        kontoSvSachkonten = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoSvSachkonten = Convert.ToString(Convert.ToInt64(kontoSvSachkonten));
                                        break;
                                    }
                                }
                            }

                            for (var p = 0; p < sachkontoZeilen.Count; p++)
                            {
                                if (sachkontoZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    continue;
                                else
                                {
                                    int j = sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).Count();
                                    if (j > 2)
                                    {
                                        if ((sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe")) || (sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                            continue;
                                    }

                                    // Last scan: the first name beginning with verbdlk lul
                                    // supplies kontoVll.
                                    if ((sachkontoZeilen[p].Split(new char[]
                                    {
                                    ';'
                                    }).ElementAt(nameResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul")))
                                    {
                                        kontoVll = sachkontoZeilen[p].Split(new char[]
                                        {
                                        ';'
                                        }).ElementAt(nrResult).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                        kontoVll = Convert.ToString(Convert.ToInt64(kontoVll));
                                        break;
                                    }
                                }
                            }

                            // SkrParameter receives the record and the seven numbers, empty ones
                            // included; when it leaves LaengeSachkonten set, the length source is
                            // marked ermittelt.
                            mandantenstamm.SkrParameter(mandantenstamm, kontoBank, kontoFll, kontoGeldtransit, kontoKasse, kontoSoftware, kontoSvSachkonten, kontoVll);
                            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }

                        List<string> personenDateien = new List<string>();
                        List<string> personenZeilen = new List<string>();
                        List<int> laengenPersonen = new List<int>();
                        List<int> laengenDebitoren = new List<int>();
                        List<int> laengenKreditoren = new List<int>();

                        // Debtor and creditor lengths are measured on column 0 of every line,
                        // quotes removed. A value that parses as a number is rewritten without
                        // leading zeros, so 000123 counts as length 3, while a non-numeric value
                        // keeps its raw length. All lengths go to laengenPersonen; debtors also go to
                        // laengenDebitoren and creditors to laengenKreditoren.
                        personenDateien = Directory.EnumerateFiles(PathZeitraum, vorgabe_Debitor.ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
                        if (personenDateien.Count > 0)
                        {
                            personenZeilen = File.ReadAllLines(personenDateien[0], encoding).ToList<String>();

                            for (var p = 0; p < personenZeilen.Count; p++)
                            {
                                string personenkonto = personenZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                double kontoResult;

                                if (double.TryParse(personenkonto, out kontoResult))
                                    personenkonto = kontoResult.ToString();

                                laengenPersonen.Add(personenkonto.Length);
                                laengenDebitoren.Add(personenkonto.Length);
                            }
                        }

                        personenDateien.Clear();
                        personenZeilen.Clear();

                        personenDateien = Directory.EnumerateFiles(PathZeitraum, vorgabe_Kreditor.ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
                        if (personenDateien.Count > 0)
                        {
                            personenZeilen = File.ReadAllLines(personenDateien[0], encoding).ToList<String>();

                            for (var p = 0; p < personenZeilen.Count; p++)
                            {
                                string personenkonto = personenZeilen[p].Split(new char[]
                                {
                                ';'
                                }).ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                double kontoResult;

                                if (double.TryParse(personenkonto, out kontoResult))
                                    personenkonto = kontoResult.ToString();

                                laengenPersonen.Add(personenkonto.Length);
                                laengenKreditoren.Add(personenkonto.Length);
                            }
                        }

                        // Personen_Laengen receives the debtor, creditor and combined lengths and
                        // can leave Result false, in which case the record returns at once with an
                        // empty Mandantennummer.
                        mandantenstamm.Personen_Laengen(mandantenstamm, laengenDebitoren, laengenKreditoren, laengenPersonen);
                        if (!mandantenstamm.Result)
                        {
                            mandantenstamm.Mandantennummer = string.Empty;
                            result.Add(mandantenstamm);
                            return result;
                        }
                        else
                        if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                        {
                            if (MessageBox.Show(@"Die Personenkonten haben eine Länge kleiner 5-stellig." + "\r\n\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." +
                                "\r\n\r\n" + "Diese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden." + "\r\n\r\n" + @"Wollen Sie die Daten dennoch einlesen?", @"Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) == DialogResult.Yes)
                            {
                                personenDateien.Clear();
                                laengenPersonen.Clear();
                                laengenDebitoren.Clear();
                                laengenKreditoren.Clear();
                                sachkontoDateien.Clear();
                                sachkontoZeilen.Clear();
                                personenZeilen.Clear();
                            }
                            else
                            {
                                personenDateien.Clear();
                                laengenPersonen.Clear();
                                laengenDebitoren.Clear();
                                laengenKreditoren.Clear();
                                sachkontoDateien.Clear();
                                sachkontoZeilen.Clear();
                                personenZeilen.Clear();
                                mandantenstamm = new Mandantenstamm();
                                result.Add(mandantenstamm);
                                return result;
                            }
                        }

                        personenDateien.Clear();
                        personenZeilen.Clear();
                        laengenPersonen.Clear();
                        sachkontoDateien.Clear();
                        sachkontoZeilen.Clear();

                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }

                    List<string> mandantDateien = new List<string>();
                    // A dtb_mandant2.csv anywhere under the folder is handed to
                    // MandantenstammGespeichert with all paths found; this runs even when the
                    // scans above ended in the catch.
                    mandantDateien = Directory.EnumerateFiles(PathZeitraum, @"dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList<string>();
                    if (mandantDateien.Count > 0)
                        mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandantDateien);
                }
            }

            // Both the success path and a failed manual check with a non-OK answer end here with
            // the one record.
            result.Add(mandantenstamm);
            return result;
        }

        /// <summary>
        /// Reads all selected tables of one import into thirdPartyProvidersImport. It finds the
        /// files by name, maps columns from index.xml, scans the postings for person-to-ledger
        /// links, then reads ledger, debtor and creditor masters with their balances, and finally
        /// the postings before the balance comparison. The order matters: the person masters use
        /// Dict_Verdichtung from the posting scan, and all three master readers add to the one
        /// Dict_Abgleich_Saldenliste that is in place when Saldenabgleich_ListeBuchung runs.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A fresh balance dictionary per run, keyed by new account number and shared by
            // ledger, debtor and creditor balances alike.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            FileInfo info;
            string pathDebitorenstamm = string.Empty;
            string pathKreditorenstamm = string.Empty;
            string pathSachkontenstamm = string.Empty;
            string pathBuchungenSachkonten = string.Empty;

            string vorgabe_Debitor = "debitor.txt";
            string vorgabe_1999_Debitor = "debitoren.txt";
            string vorgabe_Kreditor = "kreditor.txt";
            string vorgabe_1999_Kreditor = "kreditoren.txt";
            string vorgabe_Sachkonto = "sachkonto.txt";
            string vorgabe_Sachposten = "sachposten.txt";

            // Every .txt file under Path_Import, at any depth.
            List<string> list = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>());
            foreach (var itemName in list)
            {
                info = new FileInfo(itemName);
                // Names are compared lower-cased with spaces removed, so Sachkonto .txt is treated
                // as sachkonto.txt, and the plural names debitoren.txt and kreditoren.txt are
                // accepted too. A table is taken only when its faktoren checkbox is set, and when
                // several files match, the last one enumerated wins.
                string x = info.Name.ToLower().Replace(" ", string.Empty);

                if (x.Equals(vorgabe_Debitor) || x.Equals(vorgabe_1999_Debitor))
                {
                    if (faktoren.Chk_Debitoren)
                        pathDebitorenstamm = info.FullName;
                }
                else
                    if (x.Equals(vorgabe_Kreditor) || x.Equals(vorgabe_1999_Kreditor))
                {
                    if (faktoren.Chk_Kreditoren)
                        pathKreditorenstamm = info.FullName;
                }
                else
                    if (x.Equals(vorgabe_Sachkonto))
                {
                    if (faktoren.Chk_Sachkonten)
                        pathSachkontenstamm = info.FullName;
                }
                else
                    if ((x.Equals(vorgabe_Sachposten) && faktoren.Chk_Buchungen))
                {
                    pathBuchungenSachkonten = info.FullName;
                }
            }

            // Column maps are rebuilt from index.xml before any table is read; every reader below
            // finds its fields through them, and a missing key makes that field or row fall away.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            // This first pass over the postings only fills Dict_Verdichtung and the skip list; the
            // postings themselves are read again at the end.
            if (!string.IsNullOrEmpty(pathBuchungenSachkonten))
                Verdichtungen1(pathBuchungenSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Ledger accounts are read before persons, so their balances enter
            // Dict_Abgleich_Saldenliste first, and a person account with the same new number is
            // summed onto that entry.
            if (!string.IsNullOrEmpty(pathSachkontenstamm))
                Sachkontenstamm(pathSachkontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(pathDebitorenstamm))
                Debitorenstamm(pathDebitorenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(pathKreditorenstamm))
                Kreditorenstamm(pathKreditorenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Postings and the balance comparison run only when a postings file was found and
            // selected.
            if (!string.IsNullOrEmpty(pathBuchungenSachkonten))
            {
                Buchungen_Sachkonten_Only_Bsl4(pathBuchungenSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // Runs after the postings are collected, with Dict_Abgleich_Saldenliste already
                // holding the master balances of this run.
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
        }

        /// <summary>
        /// Builds the four column maps for debtors, creditors, ledger and postings from index.xml:
        /// for each listed table, each field name with dots removed maps to its zero-based column.
        /// Earlier maps are discarded first. A load error is reported in a dialog and leaves the
        /// maps as far as they were filled; then the posting map is checked for the fields the
        /// readers depend on, and one warning lists everything missing.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            string analysedatei = "index.xml";
            List<string> list = new List<string>();
            list = Directory.EnumerateFiles(faktoren.Path_Import, analysedatei.ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();

            if (list.Count > 0)
            {
                // DirectoryInfo over the found file path, then Parent, gives the folder that holds
                // index.xml; with several hits the first one enumerated is used.
                DirectoryInfo infoPath = new DirectoryInfo(list.First());
                infoPath = infoPath.Parent;

                if (File.Exists(Path.Combine(infoPath.FullName, analysedatei)))
                {
                    XmlDocument doc5 = new XmlDocument();
                    try
                    {
                        doc5.Load(Path.Combine(infoPath.FullName, analysedatei));
                        // Each Table element carries its file name in URL and its columns as
                        // children of VariableLength.
                        XmlNodeList nodes5 = doc5.DocumentElement.SelectNodes("//Media//Table");

                        foreach (XmlNode item in nodes5)
                        {
                            // Debtor tables are accepted under three file names, creditor tables
                            // under three and ledger tables under two, all compared on the
                            // lower-cased URL.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("debitor.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    // o counts only children whose Name was read, so it equals the
                                    // column position as long as every child under VariableLength
                                    // names a column. A child without Name throws on InnerText, is
                                    // skipped and does not advance o.
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // Dots are removed from the name, so Nr. becomes the
                                            // key Nr that the readers look up.
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                            // The movement column is renamed to BewegungMW, the
                                            // key the debtor and creditor balance code asks for.
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // With duplicate names the first position is kept; o still
                                        // advances, so later columns keep their places.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, o);

                                        o++;
                                    }
                                    // Leaves this Table once its columns are mapped, so the
                                    // remaining file-name tests are not tried for it.
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            else
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("debito.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, o);
                                        o++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            else
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("debitoren.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty); 
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, o);
                                        o++;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Creditor tables are mapped the same way into Dict_Kreditoren,
                            // including the BewegungMW rename.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kreditor.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, o);
                                        o++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            else
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kredito.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, o);
                                        o++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            else
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kreditoren.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int o = 0;
                                    foreach (XmlNode nodeD in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeD.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            if (datenfeld.Description.Equals("Bewegung (MW)"))
                                            {
                                                datenfeld.Feld = "BewegungMW";
                                                datenfeld.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, o);
                                        o++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Ledger columns are taken without any renaming, which is why the
                            // ledger balance is looked up as Bewegung rather than BewegungMW.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("sachkonto.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int p = 0;
                                    foreach (XmlNode nodeS in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, p);
                                        p++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            else
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("sachkonto .txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int p = 0;
                                    foreach (XmlNode nodeS in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, p);
                                        p++;
                                    }
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Posting columns get four renames: the short and the full forms of
                            // both names map to GlobalerDimensionscode1 and
                            // MwStProduktbuchungsgruppe, so the readers use one key whichever form
                            // the export wrote.
                            if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("sachposten.txt"))
                            {
                                XmlNode xmlNode = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int p = 0;
                                    foreach (XmlNode nodeS in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = nodeS.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);


                                            if (datenfeld.Description.Equals("GlobalerDimensionsco"))
                                            {
                                                datenfeld.Feld = "GlobalerDimensionscode1";
                                                datenfeld.Description = "GlobalerDimensionscode1";
                                            }
                                            else
                                            if (datenfeld.Description.Equals("Globaler Dimensionscode 1"))
                                            {
                                                datenfeld.Feld = "GlobalerDimensionscode1";
                                                datenfeld.Description = "GlobalerDimensionscode1";
                                            }
                                            else
                                            if (datenfeld.Description.Equals("MwStProduktbuchungsg"))
                                            {
                                                datenfeld.Feld = "MwStProduktbuchungsgruppe";
                                                datenfeld.Description = "MwStProduktbuchungsgruppe";
                                            }
                                            else
                                           if (datenfeld.Description.Equals("MwSt-Produktbuchungsgruppe"))
                                            {
                                                datenfeld.Feld = "MwStProduktbuchungsgruppe";
                                                datenfeld.Description = "MwStProduktbuchungsgruppe";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Description))
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, p);
                                        p++;
                                    }
                                    continue;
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
                        // A load or parse failure shows the message and leaves whatever maps were
                        // filled so far; the method still goes on to the field check below.
                        MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show(@"Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                // Six posting fields are checked; every missing one is appended to hinweise and
                // all are reported together in one dialog. The dialog only warns and returns; chk4
                // collects the last three checks.
                bool chk1 = true;
                bool chk2 = true;
                bool chk3 = true;
                bool chk4 = true;
                string hinweise = string.Empty;

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    chk1 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    chk2 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => Transkationsnummer\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    chk3 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsart\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    chk4 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsnr\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    chk4 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    chk4 = false;
                    hinweise += "\r\nBuchungen Sachkonten haben kein Feld => GlobalerDimensionscode1\r\n";
                }

                if (!chk1 || !chk2 || !chk3 || !chk4)
                {
                    MessageBox.Show($"{hinweise}\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                list.Clear();
            }
        }

        #endregion Allgemein

        #region DEBITOREN
        /// <summary>
        /// First pass over the postings file: it collects only the postings that link a person to a
        /// ledger account and hands them to Verdichtungen2. A row is kept when its origin type is
        /// debitor or kreditor, MwStProduktbuchungsgruppe and GlobalerDimensionscode1 are empty,
        /// Gegenkontoart is neither debitor nor kreditor, Sachkontonr is set and a Betrag column
        /// exists. Every other row, and any row that throws, is skipped silently.
        /// </summary>
        private void Verdichtungen1(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with German number format, so 1.234,56 reads as 1234.56 whatever
            // the machine culture is.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");
            List<Buchung> buchungen = new List<Buchung>();
            int i = 0;
            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();
                // ReadLine gives null at the end and an empty string on a blank line; both end the
                // loop, so nothing after the first blank line is read. Every continue reads the
                // next line first, otherwise the loop would repeat the same row forever.
                while (!string.IsNullOrEmpty(line))
                {
                    i++;
                    Buchung buchung = new Buchung();
                    string[] felder;
                    try
                    {
                        // Each line is parsed alone with quote handling, so a quoted A;B followed
                        // by C gives two fields. A malformed quoted field throws, and the line is
                        // parsed again with quotes treated as plain text; those quotes are
                        // stripped from the values afterwards.
                        StringReader sr = new StringReader(line);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        felder = parser.ReadFields();
                        parser.Close();
                        sr.Close();
                        sr = null;
                    }
                    catch (Exception)
                    {
                        StringReader sr = new StringReader(line);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        felder = parser.ReadFields();
                        parser.Close();
                        sr.Close();
                        sr = null;
                    }

                    try
                    {
                        //HERKUNFTSART
                        int iResult;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out iResult))
                        {
                            // TrimEnd with an empty array trims trailing white space; German low
                            // and high quotes are removed along with plain ones, and the origin
                            // type is compared lower-cased.
                            buchung.Herkunftskz = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            if ((buchung.Herkunftskz.ToLower().Equals("debitor")) || (buchung.Herkunftskz.ToLower().Equals("kreditor")))
                            {
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out iResult))
                                {
                                    // Only rows with an empty MwStProduktbuchungsgruppe go on;
                                    // semicolons in it are replaced by hyphens first.
                                    buchung.BU_FREIESFELD1 = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }); ;
                                    if (string.IsNullOrEmpty(buchung.BU_FREIESFELD1))
                                    {
                                        // The origin number is the person account. The prefix goes
                                        // in front before a numeric value is rewritten without
                                        // leading zeros, as in the debtor and creditor readers, for
                                        // example 012345 with a debtor prefix of 1 becomes 1012345;
                                        // this string is AltGegenkonto, the key later stored in
                                        // Dict_Verdichtung.
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out iResult))
                                        {
                                            //HERKUNFTSNUMMER
                                            buchung.AltGegenkonto = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                                if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                                else
                                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;

                                            double result;
                                            if (double.TryParse(buchung.AltGegenkonto, out result))
                                                buchung.AltGegenkonto = result.ToString();

                                            buchung.GEGENKONTO = buchung.AltGegenkonto;
                                            string ersetzen;
                                            // With a chart change that is not the standard one,
                                            // the person number may be redirected through
                                            // dictKrUmleitung into GEGENKONTO, which
                                            // Verdichtungen2 uses for ordering within a
                                            // transaction.
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(buchung.GEGENKONTO, out ersetzen))
                                                    buchung.GEGENKONTO = ersetzen;
                                            }

                                            //TRANSAKTIONSNUMMER / BELEGNUMMER OHNE _
                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out iResult))
                                            {
                                                // The transaction number is the grouping key in
                                                // Verdichtungen2.
                                                buchung.SortNumber = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out iResult))
                                                {
                                                    buchung.BU_FREIESFELD2 = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                                    // Rows with a dimension value stop here, as do rows
                                                    // whose Gegenkontoart is debitor or kreditor.
                                                    if (string.IsNullOrEmpty(buchung.BU_FREIESFELD2))
                                                    {
                                                        // GEGENKONTOART
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out iResult))
                                                        {
                                                            string gegenkontoart = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                                            if ((gegenkontoart.ToLower() != "debitor") & (gegenkontoart.ToLower() != "kreditor"))
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out iResult))
                                                                {
                                                                    //SACHKONTONUMMER
                                                                    buchung.AltKonto = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                                                    // A row without a ledger number is skipped; a
                                                                    // numeric one loses its leading zeros, so 04400
                                                                    // becomes 4400, which the StartsWith tests in
                                                                    // Verdichtungen2 rely on.
                                                                    if (string.IsNullOrEmpty(buchung.AltKonto))
                                                                    {
                                                                        line = reader.ReadLine();
                                                                        continue;
                                                                    }

                                                                    if (double.TryParse(buchung.AltKonto, out result))
                                                                        buchung.AltKonto = result.ToString();

                                                                    //BETRAG
                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out iResult))
                                                                    {
                                                                        // The row is collected only after its amount parses;
                                                                        // a malformed amount throws and the catch below
                                                                        // skips the row.
                                                                        buchung.BETRAG = Convert.ToDouble(felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }), ci);

                                                                        buchungen.Add(buchung);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Rows from any other origin type are skipped.
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        line = reader.ReadLine();
                        continue;
                    }

                    line = reader.ReadLine();
                }
            }
            // Hands the collected rows to the grouping step, which clears the list when done.
            Verdichtungen2(buchungen, kontenrahmen_Alt);
        }

        // KONTONUMMERN FÜR DIE VERDICHTUNG ERMITTELN
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Both maps are rebuilt from scratch, so each run reflects only the current postings.
            // Rows are grouped by transaction number, and from each group one row decides a
            // person-to-ledger link; the first link recorded for a person stays and later ones are
            // ignored. The ledger account of that row also goes into
            // kontenrahmen_Alt.dictSkipkonten.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();
            foreach (var item in list.GroupBy(b => b.SortNumber))
            {
                Buchung buchung;
                int anzahlJeTransaktionsnr = item.Count();
                if (!(anzahlJeTransaktionsnr == 0))
                {
                    // A group of one row is used as it stands.
                    if (anzahlJeTransaktionsnr == 1)
                    {
                        buchung = new Buchung();
                        buchung = item.First();
                        // The prefix test sees the ledger number as normalized in Verdichtungen1,
                        // so leading zeros in the file cannot change its outcome.
                        if ((!buchung.AltKonto.StartsWith("15")) && (!buchung.AltKonto.StartsWith("177")) && (!buchung.AltKonto.StartsWith("21")) && (!buchung.AltKonto.StartsWith("26")))
                        {
                            if (!Dict_Verdichtung.ContainsKey(buchung.AltGegenkonto))
                                Dict_Verdichtung.Add(buchung.AltGegenkonto, buchung.AltKonto);

                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung.AltKonto))
                                kontenrahmen_Alt.dictSkipkonten.Add(buchung.AltKonto, 0);
                        }
                    }
                    else
                    {
                        // For a group of several rows the one with the highest numeric GEGENKONTO
                        // wins, and among equal ones the largest absolute amount. For example rows
                        // 110001 with 100.00, 110001 with -119.00 and 10005 with 500.00 give
                        // 110001 with -119.00.
                        List<Buchung> testList = new List<Buchung>();
                        foreach (var v in item)
                        {
                            testList.Add(v);
                        }
                        try
                        {
                            testList = testList.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList<Buchung>();
                        }
                        catch (Exception ex)
                        {
                            // A non-numeric GEGENKONTO makes the conversion throw. OK skips this
                            // transaction and goes on with the next group; Cancel returns at once
                            // and leaves both maps as far as they were filled.
                            switch (MessageBox.Show(ex.Message + "\r\n\r\nEs sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?\r\n\r\nOK = Nächster Datensatz\r\n\r\nAbbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                            {
                                case DialogResult.OK:
                                    continue;
                                case DialogResult.Cancel:
                                    return;
                                default:
                                    break;
                            }
                        }

                        buchung = new Buchung();
                        buchung = testList.First();
                        if ((!buchung.AltKonto.StartsWith("15")) && (!buchung.AltKonto.StartsWith("177")) && (!buchung.AltKonto.StartsWith("21")) && (!buchung.AltKonto.StartsWith("26")))
                        {
                            if (!Dict_Verdichtung.ContainsKey(buchung.AltGegenkonto))
                                Dict_Verdichtung.Add(buchung.AltGegenkonto, buchung.AltKonto);

                            // In groups of several rows a ledger account beginning with 4 still
                            // creates the link but is not added to the skip list.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung.AltKonto) && (!buchung.AltKonto.StartsWith("4")))
                                kontenrahmen_Alt.dictSkipkonten.Add(buchung.AltKonto, 0);
                        }
                    }
                }
            }

            list.Clear();
        }

        /// <summary>
        /// Reads the debtor table row by row into Personenkonto masters and, when a BewegungMW
        /// column exists, into balances. Each row's number is prefixed, normalized and converted to
        /// the new chart, checked against the debtor range and linked to its ledger account through
        /// Dict_Verdichtung. Rejected numbers go to the shared hint list, and an error or a
        /// declined range dialog can end the whole read. Both result lists are sorted by account
        /// number at the end.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits every line on semicolons; each element holds one row's fields,
            // read through Dict_Debitoren positions.
            List<string[]> test1 = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int p = 0;
            foreach (string[] xx in test1)
            {
                Personenkonto stammsatzTemp = new Personenkonto();
                Saldo saldo = new Saldo();
                p++;
                try
                {
                    // Each master is dated at the fiscal-year start and carries the new company
                    // number.
                    stammsatzTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsatzTemp.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //ALTKONTO
                    int iResult;
                    // A table without an Nr column yields no masters, because every row is
                    // skipped.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out iResult))
                    {
                        stammsatzTemp.AltKonto = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        // The prefix goes on before normalization here; a numeric result then
                        // loses any leading zeros, so 12345 with prefix 1 becomes 112345.
                        if (faktoren.Praefix_Personen_Voranstellen)
                            stammsatzTemp.AltKonto = faktoren.Praefix_Debitor + stammsatzTemp.AltKonto;

                        double result;
                        if (double.TryParse(stammsatzTemp.AltKonto, out result))
                            stammsatzTemp.AltKonto = result.ToString();

                        // The converter can return a non-numeric value for a number it cannot
                        // place. Without a chart change the master is marked rejected and listed
                        // in Liste_Hinweis_Konten_Personenkonten; with a chart change it is
                        // dropped without a hint.
                        stammsatzTemp.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammsatzTemp.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(stammsatzTemp.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammsatzTemp.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammsatzTemp);
                                continue;
                            }
                            else
                                if (faktoren.KrWechselAktiv)
                                continue;
                        }

                        //PRÄFIX MULTIPLIZIEREN
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stammsatzTemp.KONTO = Convert.ToString(Convert.ToInt64(stammsatzTemp.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // When Multiplikator_Personenkonten is above 1 the number is multiplied
                        // first, so 12345 times 10 gives 123450. The result must then lie within
                        // Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren; outside it, OK lists
                        // the master as a hint and skips it, and any other answer ends the read
                        // without the final sorting.
                        if ((Convert.ToInt64(stammsatzTemp.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(stammsatzTemp.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            if (stammsatzTemp.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammsatzTemp);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else
                        continue;

                    // A blank name becomes automatische Anlage, so the master always has a
                    // designation.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out iResult))
                    {
                        stammsatzTemp.KURZBEZ = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        stammsatzTemp.BEZEICHNUNG = stammsatzTemp.KURZBEZ;

                        if (string.IsNullOrEmpty(stammsatzTemp.KURZBEZ))
                        {
                            stammsatzTemp.KURZBEZ = "automatische Anlage";
                            stammsatzTemp.BEZEICHNUNG = stammsatzTemp.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out iResult))
                        stammsatzTemp.BEZEICHNUNG2 = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //ADRESSE
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out iResult))
                        stammsatzTemp.STRASSE = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //PLZ
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out iResult))
                        stammsatzTemp.PLZ = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //ORT
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out iResult))
                        stammsatzTemp.ORT = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    // Both spellings of the country column are tried, the second overriding the
                    // first. Every DE in the value becomes D, and a raw two-letter value is also
                    // kept as the ISO code, so DE gives LAND D and LandIsoCode DE.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out iResult))
                    {
                        stammsatzTemp.LAND = xx[iResult].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                            stammsatzTemp.LandIsoCode = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out iResult))
                    {
                        stammsatzTemp.LAND = xx[iResult].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                            stammsatzTemp.LandIsoCode = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }

                    //TELEFON1
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out iResult))
                        stammsatzTemp.TELEFON1 = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //EMAIL
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out iResult))
                        stammsatzTemp.EMAIL = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //USTID
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out iResult))
                        stammsatzTemp.USTID = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //VERDICHTKONTO
                    string verdichtkonto = string.Empty;
                    // The person number as prefixed and normalized here has to equal an
                    // AltGegenkonto key written in Verdichtungen1 for a link to be found. A found
                    // ledger number is converted to the new chart and passed to
                    // VerdichtungskontoErweitern as Int64, so a non-numeric result throws into the
                    // row's catch.
                    if (Dict_Verdichtung.ContainsKey(stammsatzTemp.AltKonto))
                        verdichtkonto = Dict_Verdichtung[stammsatzTemp.AltKonto];

                    stammsatzTemp.VERDICHTKONTO = verdichtkonto;
                    if (!string.IsNullOrEmpty(stammsatzTemp.VERDICHTKONTO))
                    {
                        stammsatzTemp.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsatzTemp.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        stammsatzTemp.VerdichtungskontoErweitern(Convert.ToInt64(stammsatzTemp.VERDICHTKONTO), faktoren);
                    }

                    stammsatzTemp.TypKonto = "D";
                    // The master is added before the balance is read, so a row whose balance fails
                    // still leaves its master in the list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(stammsatzTemp);

                    //SALDEN
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out iResult))
                    {
                        saldo.AltKonto = stammsatzTemp.AltKonto;
                        saldo.KONTO = stammsatzTemp.KONTO;
                        saldo.BEZEICHNUNG = stammsatzTemp.KURZBEZ;
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { })), 2);

                        // A negative movement is stored as a positive credit total and a positive
                        // one as debit: -250.50 gives JvkZHaben 250.50 and, after rounding to 2
                        // decimals, EndSaldo -250.50.
                        if (saldo.JahrBewegung < 0)
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else
                            saldo.JvkzSoll = saldo.JahrBewegung;

                        // SaldoLetzterMonat gets the two totals and faktoren before EndSaldo is
                        // taken as debit minus credit.
                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // A new account number opens a balance entry; a number already present,
                        // from another debtor row or from a ledger account, is added onto the
                        // dictionary total instead.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double Saldenbetrag = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Saldenbetrag + saldo.EndSaldo;
                            // Every field of the first debtor balance with this number is
                            // increased by the new one. If the earlier entry came from the ledger
                            // list, Find returns null and only the dictionary total changes.
                            Saldo saldozwischenlager = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (saldozwischenlager != null)
                            {
                                saldozwischenlager.EbSoll = saldozwischenlager.EbSoll + saldo.EbSoll;
                                saldozwischenlager.EbHaben = saldozwischenlager.EbHaben + saldo.EbHaben;
                                saldozwischenlager.EbSaldo = saldozwischenlager.EbSaldo + saldo.EbSaldo;
                                saldozwischenlager.JvkzSoll = saldozwischenlager.JvkzSoll + saldo.JvkzSoll;
                                saldozwischenlager.JvkZHaben = saldozwischenlager.JvkZHaben + saldo.JvkZHaben;
                                saldozwischenlager.EndSaldo = saldozwischenlager.EndSaldo + saldo.EndSaldo;
                                saldozwischenlager.Soll01 = saldozwischenlager.Soll01 + saldo.Soll01;
                                saldozwischenlager.Soll02 = saldozwischenlager.Soll02 + saldo.Soll02;
                                saldozwischenlager.Soll03 = saldozwischenlager.Soll03 + saldo.Soll03;
                                saldozwischenlager.Soll04 = saldozwischenlager.Soll04 + saldo.Soll04;
                                saldozwischenlager.Soll05 = saldozwischenlager.Soll05 + saldo.Soll05;
                                saldozwischenlager.Soll06 = saldozwischenlager.Soll06 + saldo.Soll06;
                                saldozwischenlager.Soll07 = saldozwischenlager.Soll07 + saldo.Soll07;
                                saldozwischenlager.Soll08 = saldozwischenlager.Soll08 + saldo.Soll08;
                                saldozwischenlager.Soll09 = saldozwischenlager.Soll09 + saldo.Soll09;
                                saldozwischenlager.Soll10 = saldozwischenlager.Soll10 + saldo.Soll10;
                                saldozwischenlager.Soll11 = saldozwischenlager.Soll11 + saldo.Soll11;
                                saldozwischenlager.Soll12 = saldozwischenlager.Soll12 + saldo.Soll12;
                                saldozwischenlager.Soll13 = saldozwischenlager.Soll13 + saldo.Soll13;
                                saldozwischenlager.Soll14 = saldozwischenlager.Soll14 + saldo.Soll14;
                                saldozwischenlager.Haben01 = saldozwischenlager.Haben01 + saldo.Haben01;
                                saldozwischenlager.Haben02 = saldozwischenlager.Haben02 + saldo.Haben02;
                                saldozwischenlager.Haben03 = saldozwischenlager.Haben03 + saldo.Haben03;
                                saldozwischenlager.Haben04 = saldozwischenlager.Haben04 + saldo.Haben04;
                                saldozwischenlager.Haben05 = saldozwischenlager.Haben05 + saldo.Haben05;
                                saldozwischenlager.Haben06 = saldozwischenlager.Haben06 + saldo.Haben06;
                                saldozwischenlager.Haben07 = saldozwischenlager.Haben07 + saldo.Haben07;
                                saldozwischenlager.Haben08 = saldozwischenlager.Haben08 + saldo.Haben08;
                                saldozwischenlager.Haben09 = saldozwischenlager.Haben09 + saldo.Haben09;
                                saldozwischenlager.Haben10 = saldozwischenlager.Haben10 + saldo.Haben10;
                                saldozwischenlager.Haben11 = saldozwischenlager.Haben11 + saldo.Haben11;
                                saldozwischenlager.Haben12 = saldozwischenlager.Haben12 + saldo.Haben12;
                                saldozwischenlager.Haben13 = saldozwischenlager.Haben13 + saldo.Haben13;
                                saldozwischenlager.Haben14 = saldozwischenlager.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception exset)
                {
                    // ErrorResult gets the exception and the 1-based row count p; OK goes on with
                    // the next row, anything else ends the read and skips the sorting below.
                    if (stammsatzTemp.ErrorResult(exset, p).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            test1.Clear();

            // Liste nach Kontonummern sortieren
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
            // The balance sort above sits outside any try, so a non-numeric KONTO there throws to
            // the caller; the master sort is guarded and on failure leaves the list unsorted.
            try
            {
                // Liste nach Kontonummern sortieren
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
            }
            catch (Exception)
            {
            }
        }
        #endregion DEBITOREN

        #region KREDITOREN
        /// <summary>
        /// Creditor counterpart of Debitorenstamm with the same steps, rules and exits. It differs
        /// in the prefix Praefix_Kreditor, the range Neu_Skr_Von_Kreditoren to
        /// Neu_Skr_Bis_Kreditoren, the lists it fills and TypKonto K, and it reverses the sign of
        /// the movement before splitting it into debit and credit.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> test1 = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int p = 0;
            foreach (string[] xx in test1)
            {
                Personenkonto stammsatzTemp = new Personenkonto();
                Saldo saldo = new Saldo();
                p++;
                try
                {
                    stammsatzTemp.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsatzTemp.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //ALTKONTO
                    int o;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out o))
                    {
                        stammsatzTemp.AltKonto = xx[o].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        // Prefix first, then normalization, as for debtors: 4711 with a prefix of
                        // 7 gives 74711.
                        if (faktoren.Praefix_Personen_Voranstellen)
                            stammsatzTemp.AltKonto = faktoren.Praefix_Kreditor + stammsatzTemp.AltKonto;

                        double result;
                        if (double.TryParse(stammsatzTemp.AltKonto, out result))
                            stammsatzTemp.AltKonto = result.ToString();

                        // Non-numeric converter results are listed as rejected when no chart
                        // change is active and dropped silently when one is.
                        stammsatzTemp.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammsatzTemp.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(stammsatzTemp.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammsatzTemp.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammsatzTemp);
                                continue;
                            }
                            else
                                if (faktoren.KrWechselAktiv)
                                continue;
                        }

                        //PRÄFIX MULTIPLIZIEREN
                        if (faktoren.Multiplikator_Personenkonten > 1)
                            stammsatzTemp.KONTO = Convert.ToString(Convert.ToInt64(stammsatzTemp.KONTO) * faktoren.Multiplikator_Personenkonten);

                        // The range check runs after the optional multiplication; declining the
                        // dialog ends the read and leaves both lists unsorted.
                        if ((Convert.ToInt64(stammsatzTemp.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) || (Convert.ToInt64(stammsatzTemp.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
                        {
                            if (stammsatzTemp.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammsatzTemp);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else
                        continue;

                    //NAME
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out o))
                    {
                        stammsatzTemp.KURZBEZ = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        stammsatzTemp.BEZEICHNUNG = stammsatzTemp.KURZBEZ;

                        if (string.IsNullOrEmpty(stammsatzTemp.KURZBEZ))
                        {
                            stammsatzTemp.KURZBEZ = "automatische Anlage";
                            stammsatzTemp.BEZEICHNUNG = stammsatzTemp.KURZBEZ;
                        }
                    }

                    //NAME2
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out o))
                        stammsatzTemp.BEZEICHNUNG2 = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //ADRESSE
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out o))
                        stammsatzTemp.STRASSE = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //PLZ
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out o))
                        stammsatzTemp.PLZ = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //ORT
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out o))
                        stammsatzTemp.ORT = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    // Country handling as for debtors: both spellings are tried and DE becomes D
                    // in LAND.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out o))
                    {
                        stammsatzTemp.LAND = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                            stammsatzTemp.LandIsoCode = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out o))
                    {
                        stammsatzTemp.LAND = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                            stammsatzTemp.LandIsoCode = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }

                    //TELEFON1
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out o))
                        stammsatzTemp.TELEFON1 = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //EMAIL
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out o))
                        stammsatzTemp.EMAIL = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //USTID
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out o))
                        stammsatzTemp.USTID = xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    //VERDICHTKONTO
                    string verdichtkonto = string.Empty;
                    // Creditors take their ledger link from the same Dict_Verdichtung as debtors,
                    // keyed by the prefixed, normalized number.
                    if (Dict_Verdichtung.ContainsKey(stammsatzTemp.AltKonto))
                        verdichtkonto = Dict_Verdichtung[stammsatzTemp.AltKonto];

                    stammsatzTemp.VERDICHTKONTO = verdichtkonto;
                    if (!string.IsNullOrEmpty(stammsatzTemp.VERDICHTKONTO))
                    {
                        stammsatzTemp.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsatzTemp.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        stammsatzTemp.VerdichtungskontoErweitern(Convert.ToInt64(stammsatzTemp.VERDICHTKONTO), faktoren);
                    }

                    stammsatzTemp.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(stammsatzTemp);

                    //SALDEN
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out o))
                    {
                        saldo.AltKonto = stammsatzTemp.AltKonto;
                        saldo.KONTO = stammsatzTemp.KONTO;
                        saldo.BEZEICHNUNG = stammsatzTemp.KURZBEZ;
                        // The sign is reversed before the split: a movement of 300 becomes -300
                        // and is stored as credit 300, while -300 becomes debit 300. The parse
                        // uses the machine culture, as for debtors.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(xx[Convert.ToInt32(o)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { })) * -1, 2);

                        if (saldo.JahrBewegung < 0)
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else
                            saldo.JvkzSoll = saldo.JahrBewegung;

                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // Creditor balances share Dict_Abgleich_Saldenliste with ledger and debtor
                        // balances; a number already present there is summed into it.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double Saldenbetrag = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Saldenbetrag + saldo.EndSaldo;

                            // Only a matching entry in the creditor list receives the field sums;
                            // an entry that came from another list leaves Find at null.
                            Saldo saldozwischenlager = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (saldozwischenlager != null)
                            {
                                saldozwischenlager.EbSoll = saldozwischenlager.EbSoll + saldo.EbSoll;
                                saldozwischenlager.EbHaben = saldozwischenlager.EbHaben + saldo.EbHaben;
                                saldozwischenlager.EbSaldo = saldozwischenlager.EbSaldo + saldo.EbSaldo;
                                saldozwischenlager.JvkzSoll = saldozwischenlager.JvkzSoll + saldo.JvkzSoll;
                                saldozwischenlager.JvkZHaben = saldozwischenlager.JvkZHaben + saldo.JvkZHaben;
                                saldozwischenlager.EndSaldo = saldozwischenlager.EndSaldo + saldo.EndSaldo;
                                saldozwischenlager.Soll01 = saldozwischenlager.Soll01 + saldo.Soll01;
                                saldozwischenlager.Soll02 = saldozwischenlager.Soll02 + saldo.Soll02;
                                saldozwischenlager.Soll03 = saldozwischenlager.Soll03 + saldo.Soll03;
                                saldozwischenlager.Soll04 = saldozwischenlager.Soll04 + saldo.Soll04;
                                saldozwischenlager.Soll05 = saldozwischenlager.Soll05 + saldo.Soll05;
                                saldozwischenlager.Soll06 = saldozwischenlager.Soll06 + saldo.Soll06;
                                saldozwischenlager.Soll07 = saldozwischenlager.Soll07 + saldo.Soll07;
                                saldozwischenlager.Soll08 = saldozwischenlager.Soll08 + saldo.Soll08;
                                saldozwischenlager.Soll09 = saldozwischenlager.Soll09 + saldo.Soll09;
                                saldozwischenlager.Soll10 = saldozwischenlager.Soll10 + saldo.Soll10;
                                saldozwischenlager.Soll11 = saldozwischenlager.Soll11 + saldo.Soll11;
                                saldozwischenlager.Soll12 = saldozwischenlager.Soll12 + saldo.Soll12;
                                saldozwischenlager.Soll13 = saldozwischenlager.Soll13 + saldo.Soll13;
                                saldozwischenlager.Soll14 = saldozwischenlager.Soll14 + saldo.Soll14;
                                saldozwischenlager.Haben01 = saldozwischenlager.Haben01 + saldo.Haben01;
                                saldozwischenlager.Haben02 = saldozwischenlager.Haben02 + saldo.Haben02;
                                saldozwischenlager.Haben03 = saldozwischenlager.Haben03 + saldo.Haben03;
                                saldozwischenlager.Haben04 = saldozwischenlager.Haben04 + saldo.Haben04;
                                saldozwischenlager.Haben05 = saldozwischenlager.Haben05 + saldo.Haben05;
                                saldozwischenlager.Haben06 = saldozwischenlager.Haben06 + saldo.Haben06;
                                saldozwischenlager.Haben07 = saldozwischenlager.Haben07 + saldo.Haben07;
                                saldozwischenlager.Haben08 = saldozwischenlager.Haben08 + saldo.Haben08;
                                saldozwischenlager.Haben09 = saldozwischenlager.Haben09 + saldo.Haben09;
                                saldozwischenlager.Haben10 = saldozwischenlager.Haben10 + saldo.Haben10;
                                saldozwischenlager.Haben11 = saldozwischenlager.Haben11 + saldo.Haben11;
                                saldozwischenlager.Haben12 = saldozwischenlager.Haben12 + saldo.Haben12;
                                saldozwischenlager.Haben13 = saldozwischenlager.Haben13 + saldo.Haben13;
                                saldozwischenlager.Haben14 = saldozwischenlager.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception exset)
                {
                    // Error handling as for debtors: OK goes on with the next row, anything else
                    // stops before the sorting.
                    if (stammsatzTemp.ErrorResult(exset, p).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            test1.Clear();

            // Liste nach Kontonummern sortieren
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();

            try
            {
                // Liste nach Kontonummern sortieren
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
            }
            catch (Exception)
            {
            }
        }
        #endregion KREDITOREN

        #region SACHKONTEN
        /// <summary>
        /// Reads the ledger table into Sachkonto masters, sub-accounts and balances. Total and
        /// heading rows are skipped, each number is converted to the new chart, dotted numbers are
        /// split into account and sub-account, and numbers are extended through
        /// Sachkonto_Nummern_Erweitern. Masters collect in sachkonten and only the first per new number
        /// is kept; a balance is skipped when SkipKonto_Check answers true for its account. All
        /// three result lists are sorted at the end.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Local collection so that duplicates by new number can be removed before anything
            // reaches ListeStammSachkonten.
            List<Sachkonto> sachkonten = new List<Sachkonto>();
            List<string[]> test1 = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int p = 0;
            foreach (string[] xx in test1)
            {
                p++;
                Sachkonto stammsatzTempS = new Sachkonto();
                Unterkonto stammsatzTempU = new Unterkonto();
                Saldo saldo = new Saldo();
                try
                {
                    // Rows whose column 1 contains summe, whose column 2 names a total or heading,
                    // or whose column 3 contains überschrift with umlaut are not accounts. A row
                    // with fewer than two fields throws on xx[1] and is reported through
                    // ErrorResult.
                    if (xx[1].Replace("\"", "").ToLower().Contains("summe"))
                        continue;

                    if (xx.Length > 2)
                    {
                        if (xx[2].Replace("\"", "").ToLower().Contains("summe"))
                            continue;

                        if (xx[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                            continue;

                        if (xx[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                            continue;

                        if (xx[2].Replace("\"", "").ToLower().Contains("von-summe"))
                            continue;
                    }

                    if ((xx.Length > 3) && (xx[3].Replace("\"", "").ToLower().Contains("überschrift")))
                        continue;

                    stammsatzTempS.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsatzTempS.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //ALTKONTO
                    int iResult;
                    // Without an Nr column no ledger masters are read.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out iResult))
                    {
                        stammsatzTempS.AltKonto = xx[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        double result;
                        if (double.TryParse(stammsatzTempS.AltKonto, out result))
                            stammsatzTempS.AltKonto = result.ToString();

                        // The converter result decides the row's fate: non-numeric means rejected,
                        // listed only when no chart change is active, and 0 means skipped without
                        // a hint.
                        stammsatzTempS.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsatzTempS.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(stammsatzTempS.KONTO, out result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammsatzTempS.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammsatzTempS);
                                continue;
                            }
                            else
                                if (faktoren.KrWechselAktiv)
                                continue;
                        }

                        if (stammsatzTempS.KONTO == "0")
                            continue;
                    }
                    else
                        continue;

                    // Short and long designation both come from the Name column.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out iResult))
                    {
                        stammsatzTempS.KURZBEZ = xx[Convert.ToInt32(iResult)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        stammsatzTempS.BEZEICHNUNG = xx[Convert.ToInt32(iResult)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }

                    //Trennung UKTO
                    string[] splitkto = stammsatzTempS.KONTO.Split('.');
                    // A number with a dot is split: 1200.01 keeps 1200 as the account and passes
                    // 01, the designation and 1200 to UnterkontoSachkontoErmitteln; the main
                    // account's designations are then blanked.
                    if (splitkto.Length > 1)
                    {
                        stammsatzTempS.KONTO = splitkto[0];
                        stammsatzTempU.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitkto[1], stammsatzTempS.BEZEICHNUNG, splitkto[0]);
                        stammsatzTempS.KURZBEZ = "";
                        stammsatzTempS.BEZEICHNUNG = "";
                    }

                    double result1;
                    // Only a numeric account is extended through Sachkonto_Nummern_Erweitern; any
                    // other is rejected, and listed only when no chart change is active.
                    if (double.TryParse(stammsatzTempS.KONTO, out result1))
                        stammsatzTempS.Sachkonto_Nummern_Erweitern(stammsatzTempS, faktoren);
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammsatzTempS.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammsatzTempS);
                        }

                        continue;
                    }

                    // Compared after the extension, so the test sees the number as
                    // Sachkonto_Nummern_Erweitern left it.
                    if (stammsatzTempS.KONTO == "9007")
                    {
                        stammsatzTempS.KONTENART = "0";
                        stammsatzTempS.SATZART = "KA";
                    }

                    // The master is kept before the balance check below, so an account whose
                    // balance is skipped still appears in the master list.
                    sachkonten.Add(stammsatzTempS);

                    // stammsatzTempU is filled only in the split branch above; it reaches
                    // ListeStammUnterkonten only when its SATZARTUKTO reads UK.
                    if (stammsatzTempU.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammsatzTempU);

                    //SALDEN
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out iResult))
                    {
                        // SkipKonto_Check gets the old number, passed through Int64 when numeric;
                        // a true answer drops only this balance, never the master already
                        // collected.
                        saldo.AltKonto = stammsatzTempS.AltKonto;
                        bool save = false;
                        if (double.TryParse(saldo.AltKonto, out result1))
                            save = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        else
                            save = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);

                        if (save)
                            continue;

                        saldo.KONTO = stammsatzTempS.KONTO;
                        saldo.BEZEICHNUNG = stammsatzTempS.KURZBEZ;
                        // The Bewegung column is parsed in the machine culture and rounded to 2
                        // decimals; -80 is stored as credit 80 and 80 as debit 80.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(xx[Convert.ToInt32(iResult)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { })), 2);

                        if (saldo.JahrBewegung < 0)
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        else
                            saldo.JvkzSoll = saldo.JahrBewegung;

                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        // Ledger balances are the first added in a run, so a number already in the
                        // dictionary here comes from another ledger row with the same new number,
                        // and its fields are summed into the first entry.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double Saldenbetrag = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Saldenbetrag + saldo.EndSaldo;
                            Saldo saldozwischenlager = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (saldozwischenlager != null)
                            {
                                saldozwischenlager.EbSoll = saldozwischenlager.EbSoll + saldo.EbSoll;
                                saldozwischenlager.EbHaben = saldozwischenlager.EbHaben + saldo.EbHaben;
                                saldozwischenlager.EbSaldo = saldozwischenlager.EbSaldo + saldo.EbSaldo;
                                saldozwischenlager.JvkzSoll = saldozwischenlager.JvkzSoll + saldo.JvkzSoll;
                                saldozwischenlager.JvkZHaben = saldozwischenlager.JvkZHaben + saldo.JvkZHaben;
                                saldozwischenlager.EndSaldo = saldozwischenlager.EndSaldo + saldo.EndSaldo;
                                saldozwischenlager.Soll01 = saldozwischenlager.Soll01 + saldo.Soll01;
                                saldozwischenlager.Soll02 = saldozwischenlager.Soll02 + saldo.Soll02;
                                saldozwischenlager.Soll03 = saldozwischenlager.Soll03 + saldo.Soll03;
                                saldozwischenlager.Soll04 = saldozwischenlager.Soll04 + saldo.Soll04;
                                saldozwischenlager.Soll05 = saldozwischenlager.Soll05 + saldo.Soll05;
                                saldozwischenlager.Soll06 = saldozwischenlager.Soll06 + saldo.Soll06;
                                saldozwischenlager.Soll07 = saldozwischenlager.Soll07 + saldo.Soll07;
                                saldozwischenlager.Soll08 = saldozwischenlager.Soll08 + saldo.Soll08;
                                saldozwischenlager.Soll09 = saldozwischenlager.Soll09 + saldo.Soll09;
                                saldozwischenlager.Soll10 = saldozwischenlager.Soll10 + saldo.Soll10;
                                saldozwischenlager.Soll11 = saldozwischenlager.Soll11 + saldo.Soll11;
                                saldozwischenlager.Soll12 = saldozwischenlager.Soll12 + saldo.Soll12;
                                saldozwischenlager.Soll13 = saldozwischenlager.Soll13 + saldo.Soll13;
                                saldozwischenlager.Soll14 = saldozwischenlager.Soll14 + saldo.Soll14;
                                saldozwischenlager.Haben01 = saldozwischenlager.Haben01 + saldo.Haben01;
                                saldozwischenlager.Haben02 = saldozwischenlager.Haben02 + saldo.Haben02;
                                saldozwischenlager.Haben03 = saldozwischenlager.Haben03 + saldo.Haben03;
                                saldozwischenlager.Haben04 = saldozwischenlager.Haben04 + saldo.Haben04;
                                saldozwischenlager.Haben05 = saldozwischenlager.Haben05 + saldo.Haben05;
                                saldozwischenlager.Haben06 = saldozwischenlager.Haben06 + saldo.Haben06;
                                saldozwischenlager.Haben07 = saldozwischenlager.Haben07 + saldo.Haben07;
                                saldozwischenlager.Haben08 = saldozwischenlager.Haben08 + saldo.Haben08;
                                saldozwischenlager.Haben09 = saldozwischenlager.Haben09 + saldo.Haben09;
                                saldozwischenlager.Haben10 = saldozwischenlager.Haben10 + saldo.Haben10;
                                saldozwischenlager.Haben11 = saldozwischenlager.Haben11 + saldo.Haben11;
                                saldozwischenlager.Haben12 = saldozwischenlager.Haben12 + saldo.Haben12;
                                saldozwischenlager.Haben13 = saldozwischenlager.Haben13 + saldo.Haben13;
                                saldozwischenlager.Haben14 = saldozwischenlager.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception exset)
                {
                    // ErrorResult gets the 1-based row count; OK continues, anything else returns
                    // before deduplication, so nothing from this table reaches
                    // ListeStammSachkonten.
                    if (stammsatzTempS.ErrorResult(exset, p).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // Doppelte Konten aus dem Stamm entfernen
            foreach (var item in sachkonten.GroupBy(k => k.KONTO))
            {
                // The first master read for each new number wins, so two old accounts mapped to
                // 4400 keep the first row's designation.
                thirdPartyProvidersImport.ListeStammSachkonten.Add(item.First());
            }

            sachkonten.Clear();
            test1.Clear();

            // Liste nach Kontonummern sortieren
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Sachkonto>();
            // Sub-accounts are ordered by main account, then by sub-account number. All three
            // sorts convert to Int64 outside any try, so a non-numeric value throws to the caller.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList<Unterkonto>();
            // Liste nach Kontonummern sortieren
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
        }
        #endregion SACHKONTEN

        #region BUCHUNGEN SACHKONTEN ONLY

        // ONLY BSL 4
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Second pass over the postings file, reading every row into a Buchung for the BSL 4
            // posting list. A row is skipped when its Gegenkontoart is anlage, its posting or
            // document date does not parse, or its ledger number is missing; rows whose accounts
            // are rejected go to Liste_Hinweis_Konten_Buchungen. Ledger accounts for which
            // SkipKonto_Check answers true are replaced by the row's person account. The finished
            // list goes to Buchungen_Einzeln_BSL4 unless an error dialog ends the read first.
            List<Buchung> buchungen = new List<Buchung>();
            // Amounts always parse in German format; dates use the machine culture through
            // DateTime.TryParse.
            CultureInfo ci = CultureInfo.CreateSpecificCulture("de-DE");

            int i = 0;
            using (StreamReader reader = new StreamReader(path, encoding))
            {
                string line = reader.ReadLine();
                // As in Verdichtungen1, a blank line ends the read and every skip reads the next
                // line before continuing.
                while (!string.IsNullOrEmpty(line))
                {
                    i++;
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();
                    string[] felder;
                    string personenkonto = string.Empty;
                    // BU_FREIESFELD11 starts as an empty string, so a file without a Systembuchung
                    // column still yields a defined value.
                    buchung.BU_FREIESFELD11 = string.Empty;

                    try
                    {
                        // Same parse as in the first pass: quoted fields first, with the
                        // quote-blind parse as fallback on a malformed line.
                        StringReader sr = new StringReader(line);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        felder = parser.ReadFields();
                        parser.Close();
                        sr.Close();
                        sr = null;
                    }
                    catch (Exception)
                    {
                        StringReader sr = new StringReader(line);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        felder = parser.ReadFields();
                        parser.Close();
                        sr.Close();
                        sr = null;
                    }

                    try
                    {
                        //NEUE WGR KONTENRAHMEN / MANDANT-NUMMERN
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        //GEGENKONTOART
                        int iResult;
                        // Gegenkontoart is kept in BU_FREIESFELD13 and also chooses the
                        // counter-account prefix further down; rows typed anlage are not imported.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out iResult))
                        {
                            buchung.BU_FREIESFELD13 = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //BUCHUNGSDATUM
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out iResult))
                        {
                            // BuchungsDatumTag_Pruefung receives the raw value and faktoren; a
                            // value DateTime.TryParse cannot read skips the row. The date is
                            // rebuilt from its parts with a two-digit month, 3. becoming 03., and
                            // from it come the fiscal-year month and the calendar month and year.
                            buchung.BUCHUNGSDATUMTAG = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);

                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime dateResult))
                            {
                                string Tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string Monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (Monat.Length == 2)
                                    Monat = "0" + Monat;

                                string Jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                buchung.BUCHUNGSDATUMTAG = Tag + Monat + Jahr;
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        //HERKUNFTSART
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out iResult))
                        {
                            // The origin type decides below whether Herkunftsnr is taken as a
                            // person account.
                            buchung.Herkunftskz = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out iResult))
                        {
                            //HERKUNFTSNUMMER
                            if ((buchung.Herkunftskz.ToLower().Equals("debitor")) || (buchung.Herkunftskz.ToLower().Equals("kreditor")))
                            {
                                // For debtor and creditor origins the origin number becomes the
                                // person account, prefixed by type when prefixes are on; it is
                                // used as read, without the numeric normalization applied to the
                                // ledger and counter numbers.
                                personenkonto = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                        personenkonto = faktoren.Praefix_Debitor + personenkonto;
                                    else
                                        personenkonto = faktoren.Praefix_Kreditor + personenkonto;
                                }
                            }
                        }

                        //TRANSAKTIONSNUMMER / BELEGNUMMER OHNE _
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out iResult))
                        {
                            // The transaction number is later joined with the posting date to form
                            // SortNumber.
                            buchung.SortNumber = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        //BELEGART
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out iResult))
                        {
                            buchung.BU_FREIESFELD12 = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        //SACHKONTONUMMER
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out iResult))
                        {
                            // An empty ledger number skips the row; a numeric one loses its
                            // leading zeros.
                            buchung.AltKonto = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            double result;
                            if (double.TryParse(buchung.AltKonto, out result))
                                buchung.AltKonto = result.ToString();

                            bool save = false;
                            // SkipKonto_Check is asked with the number passed through Int64 when
                            // numeric.
                            if (double.TryParse(buchung.AltKonto, out result))
                                save = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            else
                                save = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                            // For a skipped ledger account the row is kept only when it has a
                            // person account, which then stands in as AltKonto before
                            // Ermitteln_Konto derives KONTO; without one the row is dropped. A
                            // rejection by Ermitteln_Konto lists the row as a hint and skips it.
                            if (save)
                            {
                                if (!string.IsNullOrEmpty(personenkonto))
                                {
                                    // Neues Konto mit altem Gegenkonto
                                    buchung.AltKonto = personenkonto;
                                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                    if (buchung.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                        line = reader.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            // A postings table without a Sachkontonr column yields no rows at all.
                            line = reader.ReadLine();
                            continue;
                        }

                        //BELEGDATUM
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out iResult))
                        {
                            buchung.BELEGDATUM = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime dateResult))
                            {
                                // Datum kann nicht aufbereitet werden - Buchung wird übersprungen
                                line = reader.ReadLine();
                                continue;
                            }

                            // The document date is rebuilt as dd.MM.yyyy with day and month
                            // padded, so 5 March 2023 becomes 05.03.2023;
                            // BelegdatumsPruefung_ohne_BuchungsdatumTag then receives it as a
                            // DateTime together with faktoren.
                            string Tag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (Tag.Length == 2)
                                Tag = "0" + Tag;

                            string Monat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (Monat.Length == 2)
                                Monat = "0" + Monat;

                            string Jahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();
                            buchung.BELEGDATUM = Tag + Monat + Jahr;
                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }

                        //BELEGNUMMER
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out iResult))
                        {
                            // Semicolons in the document number become hyphens, as they do in the
                            // posting text below.
                            buchung.BELEGNR = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        //Externe Belegnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out iResult))
                        {
                            buchung.BELEGNR2 = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        buchung.BELEGNR2 = buchung.SortNumber;

                        //BUCHUNGSTEXT
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out iResult))
                        {
                            buchung.BUCHUNGSTEXT = felder[iResult].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        //GEGENKONTO
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out iResult))
                        {
                            //ALTKONTO
                            buchung.AltGegenkonto = felder[iResult].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            // DIVERSE and an empty value both become 0 as the old counter account.
                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                                buchung.AltGegenkonto = "0";

                            // The prefix follows Gegenkontoart: debitor takes the debtor prefix,
                            // kreditor the creditor prefix, any other type none. The prefixed
                            // value is then normalized, so 4711 with a prefix of 7 becomes 74711.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (buchung.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                else
                                    if (buchung.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                            }

                            double result; ;
                            if (double.TryParse(buchung.AltGegenkonto, out result))
                                buchung.AltGegenkonto = result.ToString();

                            //GEGENKONTO
                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // A rejected counter account is moved into AltKonto and KONTO before
                            // the row goes to the hint list, so the list shows the failing number
                            // in the account fields.
                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        if (buchung.GEGENKONTO.Equals("1"))
                            buchung.GEGENKONTO = "1500";

                        //SYSTEMBUCHUNG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out iResult))
                        {
                            // The Systembuchung value is carried through unchanged apart from
                            // quote removal.
                            buchung.BU_FREIESFELD11 = felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }

                        //SOLLBETRAG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out iResult))
                        {
                            // Debit and credit amounts are parsed in German format when their
                            // columns exist.
                            buchung.BetragSoll = Convert.ToDouble(felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }), ci);
                        }

                        //HABENBETRAG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out iResult))
                        {
                            buchung.BetragHaben = Convert.ToDouble(felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }), ci);
                        }

                        // A Betrag column wins; without one the amount is debit minus credit,
                        // rounded to 2 decimals, so debit 0 and credit 250,50 give -250.5.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out iResult))
                        {
                            buchung.BETRAG = Convert.ToDouble(felder[iResult].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }), ci);
                        }
                        else
                        {
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        // A row whose account or counter account equals one of the three
                        // Neu_Skr_Sv_ numbers gets key 7 and its amount copied to
                        // BetragSaldovortrag; every other row gets 4. Both accounts must be
                        // numeric here, or Convert throws into the row's error dialog.
                        if ((Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach) || (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach))
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                            if ((Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb) || (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb))
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                                if ((Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred) || (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred))
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                            buchung.BUCHUNGSSL = "4";

                        // SortNumber becomes transaction number, underscore, posting date, for
                        // example 4711_15.03.2023, so equal transaction numbers on different dates
                        // stay apart.
                        buchung.SortNumber = buchung.SortNumber + "_" + buchung.BUCHUNGSDATUMTAG;

                        buchungen.Add(buchung);
                    }
                    catch (Exception exbuc)
                    {
                        // ErrorResult gets the 1-based line count i; OK skips the row, anything
                        // else returns, and the rows gathered so far are not passed on.
                        if (buchung.ErrorResult(exbuc, i).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                            return;
                    }
                    line = reader.ReadLine();
                }
            }

            // All surviving rows are handed over in file order.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungen, faktoren);
        }
        #endregion BUCHUNGEN SACHKONTEN ONLY
    }
}
