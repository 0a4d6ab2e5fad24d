/*
 * Implements IThirdPartyProvider for a tax-audit export made of an index.xml plus
 * semicolon-separated CSV files. CanConvert recognises such an export by its file names.
 * MandantenstammAusWirtschaftsjahr builds one client master record from the index header, the
 * chart of accounts and the customer and supplier files. DatenEinlesen does the import. It first
 * maps each CSV's column names to positions taken from index.xml, storing them in the Dict_* maps
 * of the shared ThirdPartyProvidersImport. It then reads customers, suppliers, general ledger
 * accounts and journal lines, in that order, into that object's lists. Rejected accounts go to
 * static hint lists, and every posting is booked against a counter account taken from Faktoren.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;

using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most members are fixed answers to the IThirdPartyProvider contract. The work happens in
    /// CanConvert, MandantenstammAusWirtschaftsjahr and DatenEinlesen, which share no instance
    /// state except the encoding property.
    /// </summary>
    public class BueroWare : IThirdPartyProvider
    {
        /// <summary>
        /// Windows-1252 by default. It is passed to Faktoren.PrepareData by all four CSV readers
        /// and used for the chart-of-accounts scan in MandantenstammAusWirtschaftsjahr. The
        /// customer and supplier length scan there opens its files with code page 1252 directly, so
        /// setting this property does not change that scan.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Fixed to the clearing-account mode. Kontenblatt_Buchungen matches it by giving every
        /// posting that is not an opening balance Faktoren.Neu_Skr_VerrechnungsKonto as counter
        /// account.
        /// </summary>
        public string Aufbereitungsart
        {
            get{ return "Verrechnungskonto"; }
        }

        #region Properties
        public bool Automatically
        {
            get;
            set;
        }

        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        }

        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }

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
        /// The chk_* pairs below are constants. Debitoren, Kreditoren, Sachkonten, Buchungen and
        /// Finanzbuchhaltung are enabled and checked, Mandant is checked but not enabled, and
        /// Anlagenbuchhaltung, OpListen and SaldenListen are off. DatenEinlesen still reads each
        /// file only when the matching Faktoren.Chk_* flag is set.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return (false);
            }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return (false);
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
                return (false);
            }
        }

        public bool chk_Mandant_Checked
        {
            get
            {
                return (true);
            }
        }

        public bool chk_OpListen_Enabled
        {
            get
            {
                return (false);
            }
        }

        public bool chk_OpListen_Checked
        {
            get
            {
                return (false);
            }
        }

        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return (true);
            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return (true);
            }
        }

        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return (false);
            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return (false);
            }
        }

        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true. Kontenblatt_Buchungen fills BU_FREIESFELD1 to BU_FREIESFELD4 from the
        /// GKTO_NR, UST_SATZ, UST_BETRAG and USTKONTO_NR columns.
        /// </summary>
        public bool FreieFelder
        {
            get
            {
                return true;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return (false);
            }
        }

        /// <summary>
        /// All prefix switches return false and both prefix values return 0, so no account-number
        /// prefix settings are offered for this provider.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return (false);
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return (false);
            }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return (false);
            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return (false);
            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                    return (false);
            }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 0;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// ToString is not overridden in this class, so this yields the namespace-qualified type
        /// name. The code here uses Split('.').Last() on it to get the bare class name for
        /// Mandantenstamm.Provider and error messages.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }

        #endregion Properties
        #region Dateien erkennen
        /// <summary>
        /// All three conditions must hold somewhere in the list, after lower-casing each file name.
        /// Some name must contain journal_mit, some name must contain kontenplan.csv, and some name
        /// must equal index.xml exactly. For example Index.XML, KONTENPLAN.csv and
        /// Journal_mit_Belegen.csv together return true, while the same list without the index file
        /// returns false. An empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            bool Buchungsdaten = false;
            bool Konten = false;
            bool Index = false;

            string sFileBuchungsdaten = "journal_mit";
            string sFileSachkonten = "kontenplan.csv";
            string sFileIndex = "index.xml";

            foreach (String sFile in FremdanbieterInfos)
            {
                // FileInfo only splits off the name part; the directory part of each path is
                // ignored and the files need not exist.
                FileInfo _file = new FileInfo(sFile);
                String sFileName = _file.Name.ToLower();

                if (sFileName.Contains(sFileBuchungsdaten))
                {
                    Buchungsdaten = true;
                }

                if (sFileName.Contains(sFileSachkonten))
                {
                    Konten = true;
                }

                if (sFileName.Equals(sFileIndex))
                {
                    Index = true;
                }
            }

            return (Buchungsdaten && Konten && Index);
        }

        #endregion Dateien erkennen
        #region SetControls (Embedded Provider)
        /// <summary>
        /// Builds a new list on every call, so changes a caller makes to the returned list do not
        /// affect later calls.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            List<String> _listEmbeddedProvider = new List<string>() { "BüroWare", "Opensoft" };
            return _listEmbeddedProvider;
        }

        /// <summary>
        /// True only when ProviderName equals one of the EmbeddedProvider names exactly. The string
        /// comparison is ordinal and case-sensitive, so a differently cased name returns false, as
        /// does null.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool _Parameter = false;

            List<String> _listEmbeddedProvider = EmbeddedProvider();

            foreach (String sName in _listEmbeddedProvider)
            {
                if (sName == ProviderName)
                {
                    _Parameter = true;
                    break;
                }
            }

            return (_Parameter);
        }
        #endregion SetControls (Embedded Provider)
        #region MandantenstammAusWirtschaftsjahr
        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm. A failure is signalled inside
        /// that entry by an empty Mandantennummer, and by Result false where the code sets it,
        /// never by an empty list. With ErkennungArt "manuell" the Analyse check decides Result;
        /// any other value skips that check. The record is then filled in stages: name and place
        /// from index.xml, account parameters from kontenplan.csv, person-account lengths from the
        /// customer and supplier files, and finally whatever dtb_mandant2.csv supplies.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            #region VarDecl
            Analyse analyse = new Analyse();

            List<Mandantenstamm> liste = new List<Mandantenstamm>();
            FileInfo sourceFileInfo;

            List<String> files;
            List<String> files1;

            Mandantenstamm mandantenstamm = new Mandantenstamm();

            #endregion VarDecl

            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // When the manual check fails, only an "OK" answer from ErrorResult ends the method
            // here. Any other answer skips all detection below but still runs the dtb_mandant2.csv
            // lookup and returns the entry.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    liste.Add(mandantenstamm);
                    return (liste);
                }
            }
            else
            {
                List<String> filesCheck = new List<String>();
                filesCheck = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one kontenplan.csv anywhere below PathZeitraum is refused.
                // Error_AnzahlJahre_Result is given the count and the bare class name, and the
                // method returns a failed entry without reading any file.
                if (filesCheck.Count > 1)
                {
                    String message = mandantenstamm.Error_AnzahlJahre_Result(filesCheck.Count, NameDerKlasse.Split('.').Last()).ToString();
                    filesCheck.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    liste.Add(mandantenstamm);
                    return (liste);
                }

                try
                {
                    // Every index.xml below the path is read, and each DataSupplier overwrites the
                    // same fields, so with several files or suppliers the last one processed wins.
                    // PathOriginalFibu becomes the folder of that index.xml.
                    foreach (String file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        sourceFileInfo = new FileInfo(file);
                        String dirNameLast = sourceFileInfo.Directory.Name;

                        List<String> dataSuppliers = new List<String>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(sourceFileInfo.FullName);

                        XmlNodeList nodelist = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < nodelist.Count; i++)
                        {
                            // Removing every slash turns closing tags into opening ones. An inner
                            // XML of <Name>A</Name><Location>B</Location><Comment>C</Comment>
                            // therefore splits into "", "A", "", "B", "", "C", "", so word[1] is
                            // the name and word[3] the place. Slashes inside the values are
                            // removed as well.
                            dataSuppliers.Add(nodelist[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < dataSuppliers.Count; i++)
                        {
                            string[] separators = new string[] { "<Name>", "<Location>", "<Comment>" };

                            string[] word = dataSuppliers[i].Split(separators, StringSplitOptions.None);

                            // InnerXml keeps ampersands escaped, so the escape is replaced by the
                            // word und: A &amp; B becomes A und B.
                            mandantenstamm.Name1 = word[1].Replace("&amp;", "und");
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            mandantenstamm.Ort = word[3].Replace("&amp;", "und");
                            mandantenstamm.PathOriginalFibu = sourceFileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }

                }                
                catch (Exception exception)
                {
                    // A load or parse failure only shows this message. The method then goes on
                    // with the chart-of-accounts scan, keeping any fields set so far.
                    System.Windows.Forms.MessageBox.Show(exception.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }



                try
                {
                    //  Pfadermittung SKR
                    files = new List<String>();
                    List<String> lines = new List<string>();
                    files = Directory.EnumerateFiles(PathZeitraum, "kontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (files.Count > 0)
                    {
                        // Column index of the account name in kontenplan.csv, used by all seven
                        // prefix scans below.
                        int count_Sachkonten = 1;

                        String bankkonto = string.Empty;
                        String debitoren = string.Empty;
                        String geldtransit = string.Empty;
                        String kasse = string.Empty;
                        String edvKonto = string.Empty;
                        String saldenvortragSachkonten = string.Empty;
                        String verbindlichkeiten = string.Empty;

                        // Reads the single kontenplan.csv found; the check above already returned
                        // if there was more than one.
                        lines = File.ReadAllLines(files[0], encoding).ToList();

                        for (int i = 0; i < lines.Count; i++)
                        {
                            // Each of the seven scans takes the first row whose column 3 is s
                            // (quotes removed, any case) and whose column-1 name starts with the
                            // given lower-case text. If nothing matches, that variable stays
                            // empty. Column 0 is cut at the first slash and passed through Int64,
                            // which drops leading zeros, so 01200/x yields 1200. A row with fewer
                            // than four columns or a non-numeric number throws, and the client is
                            // returned as failed.
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s" 
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                bankkonto = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                bankkonto = Convert.ToString(Convert.ToInt64((bankkonto.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                            {
                                debitoren = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                debitoren = Convert.ToString(Convert.ToInt64((debitoren.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                geldtransit = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                geldtransit = Convert.ToString(Convert.ToInt64((geldtransit.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kasse = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                kasse = Convert.ToString(Convert.ToInt64((kasse.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                edvKonto = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                edvKonto = Convert.ToString(Convert.ToInt64((edvKonto.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                saldenvortragSachkonten = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                saldenvortragSachkonten = Convert.ToString(Convert.ToInt64((saldenvortragSachkonten.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "s"
                                && lines[i].Split(';').ElementAt(count_Sachkonten).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {
                                verbindlichkeiten = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                verbindlichkeiten = Convert.ToString(Convert.ToInt64((verbindlichkeiten.Split('/')).ElementAt(0)));

                                break;
                            }
                        }

                        // SkrParameter receives the seven numbers found, each empty where no row
                        // matched. When it leaves LaengeSachkonten filled, the length is marked as
                        // ermittelt.
                        mandantenstamm.SkrParameter(mandantenstamm, bankkonto, debitoren, geldtransit, kasse, edvKonto, saldenvortragSachkonten, verbindlichkeiten);

                        if (!String.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }

                    }

                    //  Längenermittlung Personenkonten
                    string debitorenFileName = "debitorenstamm.csv";
                    string kreditorenFileName = "kreditorenstamm.csv";

                    files = new List<String>();
                    files1 = new List<String>();

                    List<int> iDebitorenArray = new List<int>();
                    List<int> iKreditorenArray = new List<int>();
                    List<int> iArray = new List<int>();

                    files = Directory.EnumerateFiles(PathZeitraum, debitorenFileName.ToLower(), SearchOption.AllDirectories).ToList();

                    if (files.Count > 0)
                    {
                        files1 = File.ReadAllLines(files[0], Encoding.GetEncoding(1252)).ToList();

                        foreach (var item in files1)
                        {
                            // Only column 0 is read, with straight and typographic quotes
                            // stripped. A numeric value is reformatted through double so leading
                            // zeros vanish: 010000 counts as length 5. Every row counts, and each
                            // length goes both to the customer list and to the combined iArray.
                            string debitorennummer = item.Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            double number;

                            if (double.TryParse(debitorennummer, out number))
                            {
                                debitorennummer = number.ToString();
                            }


                            iDebitorenArray.Add(debitorennummer.Length);
                            iArray.Add(debitorennummer.Length);
                        }
                    }

                    files.Clear();
                    files1.Clear();

                    // Suppliers are measured the same way. If one of the two files is missing, its
                    // list stays empty when handed to Personen_Laengen.
                    files = Directory.EnumerateFiles(PathZeitraum, kreditorenFileName.ToLower(), SearchOption.AllDirectories).ToList();

                    if (files.Count > 0)
                    {
                        files1 = File.ReadAllLines(files[0], Encoding.GetEncoding(1252)).ToList();

                        foreach (var item in files1)
                        {
                            string kreditorennummer = item.Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            double number;

                            if (double.TryParse(kreditorennummer, out number))
                            {
                                kreditorennummer = number.ToString();
                            }


                            iKreditorenArray.Add(kreditorennummer.Length);
                            iArray.Add(kreditorennummer.Length);
                        }
                    }

                    // Personen_Laengen works from the three length lists. If it leaves Result
                    // false, the method returns a failed entry at once and dtb_mandant2.csv is not
                    // consulted.
                    mandantenstamm.Personen_Laengen(mandantenstamm, iDebitorenArray, iKreditorenArray, iArray);

                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        liste.Add(mandantenstamm);
                        return (liste);
                    }

                    iDebitorenArray.Clear();
                    iKreditorenArray.Clear();
                    iArray.Clear();
                    files.Clear();
                    files1.Clear();
                    lines.Clear();
                }
                catch (Exception)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    liste.Add(mandantenstamm);
                    return (liste);
                    
                }
            }
            // Reached after successful detection and after a failed manual check whose answer was
            // not OK. Any dtb_mandant2.csv files found below the path are handed to
            // MandantenstammGespeichert last, after all detection above.
            files = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (files.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, files);
            }

            liste.Add(mandantenstamm);

            return liste;
        }

        #endregion MandantenstammAusWirtschaftsjahr
        #region Import
        /// <summary>
        /// Collects at most one path per input type from all CSV files below Path_Import.
        /// Customers, suppliers and chart of accounts are matched by exact lower-case name and the
        /// journal by any name containing journal_mit, each only when its Faktoren.Chk_* flag is
        /// set; with several matches the last one enumerated is used. DatenfelderErmitteln must run
        /// first because every reader looks up its columns in the Dict_* maps it creates. The
        /// journal is read last, after the master-data readers have added their keys to
        /// kontenrahmen_Alt.dictSkipkonten and before any posting goes through SkipKonto_Check.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo sourceFileInfo;


            string DebitorFile = string.Empty;
            string KreditorFile = string.Empty;
            string KontenplanFile = string.Empty;
            string BuchungenFile = string.Empty;

            // Importparameter

            foreach (String file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                sourceFileInfo = new FileInfo(file);

                string fileNameLower = sourceFileInfo.Name.ToLower();

                if (fileNameLower.Equals("debitorenstamm.csv") && faktoren.Chk_Debitoren)
                {
                    DebitorFile = sourceFileInfo.FullName;
                }

                if (fileNameLower.Equals("kreditorenstamm.csv") && faktoren.Chk_Kreditoren)
                {
                    KreditorFile = sourceFileInfo.FullName;
                }

                if (fileNameLower.Equals("kontenplan.csv") && faktoren.Chk_Sachkonten)
                {
                    KontenplanFile = sourceFileInfo.FullName;
                }

                if (fileNameLower.Contains("journal_mit") && faktoren.Chk_Buchungen)
                {
                    BuchungenFile = sourceFileInfo.FullName;
                }
            }

            // Einlesen
            DatenfelderErmitteln(thirdPartyProvidersImport,faktoren);

            // An empty path means the file was not found or its flag was off, and that reader is
            // not called.
            if (!String.IsNullOrEmpty(DebitorFile))
            {
                StammDebitoren(DebitorFile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(KreditorFile))
            {
                StammKreditoren(KreditorFile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(KontenplanFile))
            {
                StammSachkonten(KontenplanFile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(BuchungenFile))
            {
                Kontenblatt_Buchungen(BuchungenFile, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

        }

        /// <summary>
        /// Ermittelt aus der index.xml die Datenfelder
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Builds, for each of the four CSV files, a map from column name to zero-based column
            // position. It reads these from the index.xml table whose URL contains the file name.
            // Positions count the children of VariableLength in document order, skipping children
            // without a Name element, so KONTO_NR, KONTO_BEZ, NAME give 0, 1, 2. The maps are
            // created anew on every call. Without a usable index.xml they stay empty, and every
            // reader then skips all rows because KONTO_NR is never found.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            string index = "index.xml";

            List<String> filesCheck = new List<String>();
            filesCheck = Directory.EnumerateFiles(faktoren.Path_Import, index.ToLower(), SearchOption.AllDirectories).ToList();

            if (filesCheck.Count > 0)
            {
                // Only the first index.xml found is used. Parent of a DirectoryInfo built on the
                // file path is the folder holding that file, and the file name is then combined
                // back onto it.
                DirectoryInfo parent = new DirectoryInfo(filesCheck.First());
                parent = parent.Parent;

                if (System.IO.File.Exists(Path.Combine(parent.FullName, index)))
                {
                    XmlDocument doc = new XmlDocument();
                    
                    try
                    {
                        doc.Load(Path.Combine(parent.FullName, index));

                        XmlNode node;

                        // //Media//Table selects every Table element below any Media element, and
                        // each table's URL is tested against all four file names.
                        foreach (XmlNode nodeMedia in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            #region DebitorenFile
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debitorenstamm.csv"))
                            {
                                node = nodeMedia.SelectSingleNode("VariableLength");
                                
                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode nodeVariableLength in node.ChildNodes)
                                    {
                                        Datenfeld _Datenfeld = new Datenfeld();

                                        try
                                        {
                                            // A child without a Name element throws here and is
                                            // skipped without taking a position, so later columns
                                            // keep their order.
                                            _Datenfeld.Feld = nodeVariableLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // A duplicate column name makes Add throw. The surrounding
                                        // catch then moves on to the next table, keeping only the
                                        // columns mapped so far for this file.
                                        thirdPartyProvidersImport.Dict_Debitoren.Add(_Datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion DebitorenFile

                            #region KreditorenFile
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kreditorenstamm.csv"))
                            {
                                node = nodeMedia.SelectSingleNode("VariableLength");

                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode nodeVariableLength in node.ChildNodes)
                                    {
                                        Datenfeld _Datenfeld = new Datenfeld();
                                        try
                                        {
                                            _Datenfeld.Feld = nodeVariableLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Kreditoren.Add(_Datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion KreditorenFile

                            #region SachkontenFile
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenplan.csv"))
                            {
                                node = nodeMedia.SelectSingleNode("VariableLength");

                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode nodeVariableLength in node.ChildNodes)
                                    {
                                        Datenfeld _Datenfeld = new Datenfeld();

                                        try
                                        {
                                            _Datenfeld.Feld = nodeVariableLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(_Datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion SachkontenFile

                            #region BuchungenFile
                            if ((nodeMedia.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journal_mit"))
                            {
                                node = nodeMedia.SelectSingleNode("VariableLength");

                                try
                                {
                                    int count = 0;

                                    foreach (XmlNode nodeVariableLength in node.ChildNodes)
                                    {
                                        Datenfeld _Datenfeld = new Datenfeld();

                                        try
                                        {
                                            _Datenfeld.Feld = nodeVariableLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        thirdPartyProvidersImport.Dict_Buchungen.Add(_Datenfeld.Feld, count);
                                        count++;
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }
                            #endregion BuchungenFile

                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure while loading or walking the document ends the walk after
                        // this message, and the maps keep whatever was filled up to then.
                        MessageBox.Show(ex.Message+ Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                    }
                    
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                filesCheck.Clear();
            }
        }

        /// <summary>
        /// Import Personenkonten Debitoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void StammDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Turns each row of the customer file into a Personenkonto and appends it to
            // ListeStammDebitoren, which is sorted by numeric KONTO at the end. A row is skipped
            // when KONTO_NR is not mapped. lineNumber counts from 1 and is handed to ErrorResult.
            // On a failing row, an OK answer skips the row, and any other answer stops reading
            // this file, so the final sort is not done either.
            var arrayString = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNumber = 0;
            foreach (string[] lineString in arrayString)
            {
                lineNumber++;

                int iPosition = 0;

                Personenkonto personenkonto = new Personenkonto();
                try
                {

                    // Every account gets the fiscal-year start as its date and the new client
                    // number, whatever the row says.
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_NR", out iPosition))
                    {
                        personenkonto.AltKonto = lineString[iPosition].Replace("\"", "");

                        double number;

                        // The double round trip removes leading zeros, so 010005 becomes 10005; a
                        // non-numeric number is kept as read.
                        if (double.TryParse(personenkonto.AltKonto, out number))
                        {
                            personenkonto.AltKonto = number.ToString();
                        }

                        // Konverter_Konto_Personenkonten maps the old number into the new chart,
                        // and a non-numeric result counts as unmapped. Without an active chart
                        // change the account is marked Abgelehnt and added to the shared hint
                        // list; with one it is dropped without a hint.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto,faktoren.KrWechselAktiv);

                        double test;

                        if (double.TryParse(personenkonto.KONTO, out test) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                            
                        }
                        else if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Only numeric mapped numbers are scaled: with multiplier 10, 10005
                            // becomes 100050. A multiplier of 1 or less leaves the number
                            // unchanged.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        //  prüfen 
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // A number outside Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren
                            // (both ends allowed) triggers the Error_Multiplizieren question. With
                            // a range of 10000 to 69999, for example, 100050 is outside. OK lists
                            // the account as a hint and skips it; any other answer stops reading
                            // this file.
                            String message = personenkonto.Error_Multiplizieren("Debitoren").ToString();

                            if(message == "OK")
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
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_BEZ", out iPosition))
                    {
                        personenkonto.BEZEICHNUNG = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NAME", out iPosition))
                    {
                        personenkonto.BEZEICHNUNG2 = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out iPosition))
                    {
                        personenkonto.STRASSE = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out iPosition))
                    {
                        personenkonto.PLZ = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out iPosition))
                    {
                        personenkonto.ORT = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LAND", out iPosition))
                    {
                        personenkonto.LAND = lineString[iPosition].Replace("\"", "");
                        // A two-letter value is also kept as LandIsoCode, and DE inside LAND is
                        // shortened to D. So DE gives LandIsoCode DE and LAND D, while longer
                        // country names are stored unchanged.
                        if (lineString[iPosition].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = lineString[iPosition].Replace("\"", "");
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USTID_STAMM", out iPosition))
                    {
                        // Spaces, hyphens and dots are removed, so DE 123.456-789 becomes
                        // DE123456789.
                        personenkonto.USTID = lineString[iPosition].Replace("\"", "").Replace(" ", String.Empty);
                        personenkonto.USTID = personenkonto.USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STNR", out iPosition))
                    {
                        personenkonto.STEUERNUMMER = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO_ART", out iPosition))
                    {
                        personenkonto.TypKonto = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("SACHKONTO_NUMMER", out iPosition))
                    {
                        // Only the part before the first slash is used, and Int64 drops leading
                        // zeros: 01400/x gives 1400. That unmapped number is recorded once in
                        // kontenrahmen_Alt.dictSkipkonten before being mapped into the new chart.
                        string[] word = lineString[iPosition].Replace("\"", "").Split('/');

                        personenkonto.VERDICHTKONTO = Convert.ToInt64(word[0]).ToString();
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        // If the mapped number carries a dot, only the part before it is kept, so
                        // 1400.01 gives 1400. An empty result skips VerdichtungskontoErweitern.
                        string[] sSv = personenkonto.VERDICHTKONTO.Split('.');

                        if (sSv.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = sSv[0];
                        }

                        if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                    }

                    // Only rows that passed the number checks reach this point. Optional columns
                    // missing from index.xml leave their fields unset.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    String message = personenkonto.ErrorResult(ex, lineNumber).ToString();

                    if (message == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            arrayString.Clear();
            // Every entry added above already went through Convert.ToInt64 in the range check, so
            // this sort key parses the same numbers.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Import Personenkonten Kreditoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void StammKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Mirrors StammDebitoren for the supplier file, using Dict_Kreditoren, the
            // Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren range and ListeStammKreditoren.
            // Rejected and out-of-range accounts go to the same static hint list as customers, so
            // the two readers need to be changed in step.
            var arrayString = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNumber = 0;
            foreach (string[] lineString in arrayString)
            {
                lineNumber++;

                int iPosition = 0;

                Personenkonto personenkonto = new Personenkonto();
                try
                {

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_NR", out iPosition))
                    {
                        personenkonto.AltKonto = lineString[iPosition].Replace("\"", "");

                        double number;

                        if (double.TryParse(personenkonto.AltKonto, out number))
                        {
                            personenkonto.AltKonto = number.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double test;

                        if (double.TryParse(personenkonto.KONTO, out test) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }

                        }
                        else if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Scaled the same way as customers: with multiplier 10, 70010 becomes
                            // 700100, which must then lie inside the supplier range.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        //  prüfen 
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            String message = personenkonto.Error_Multiplizieren("Kreditoren").ToString();

                            if (message == "OK")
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
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_BEZ", out iPosition))
                    {
                        personenkonto.BEZEICHNUNG = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NAME", out iPosition))
                    {
                        personenkonto.BEZEICHNUNG2 = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out iPosition))
                    {
                        personenkonto.STRASSE = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out iPosition))
                    {
                        personenkonto.PLZ = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out iPosition))
                    {
                        personenkonto.ORT = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LAND", out iPosition))
                    {
                        personenkonto.LAND = lineString[iPosition].Replace("\"", "");
                        if (lineString[iPosition].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = lineString[iPosition].Replace("\"", "");
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USTID_STAMM", out iPosition))
                    {
                        personenkonto.USTID = lineString[iPosition].Replace("\"", "").Replace(" ", String.Empty);
                        personenkonto.USTID = personenkonto.USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STNR", out iPosition))
                    {
                        personenkonto.STEUERNUMMER = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO_ART", out iPosition))
                    {
                        personenkonto.TypKonto = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("SACHKONTO_NUMMER", out iPosition))
                    {
                        // dictSkipkonten is shared with the customer reader. The ContainsKey check
                        // avoids a duplicate-key exception when both files name the same account.
                        string[] word = lineString[iPosition].Replace("\"", "").Split('/');

                        personenkonto.VERDICHTKONTO = Convert.ToInt64(word[0]).ToString();
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        string[] sSv = personenkonto.VERDICHTKONTO.Split('.');

                        if (sSv.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = sSv[0];
                        }

                        if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                    }

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    String message = personenkonto.ErrorResult(ex, lineNumber).ToString();

                    if (message == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            arrayString.Clear();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Import Sachkonten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void StammSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the chart-of-accounts file into ListeStammSachkonten. Numbers that carry a dot
            // after mapping also go into ListeStammUnterkonten, and both lists are sorted
            // numerically at the end. When a KONTO_ART column is mapped, only rows of type s (any
            // case) are kept; without that column every row with a KONTO_NR is kept. Afterwards,
            // when Aufbereitung_Buchungssatz is 1, a fixed set of numbers is added to
            // dictSkipkonten.
            var arrayString = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNumber = 0;
            foreach (string[] lineString in arrayString)
            {
                lineNumber++;

                int iPosition = 0;

                Sachkonto sachkonto = new Sachkonto();
                // Created for every row, but only rows whose mapped number contains a dot pass it
                // to UnterkontoSachkontoErmitteln. It is added to the list only if its SATZARTUKTO
                // then reads UK.
                Unterkonto unterkonto = new Unterkonto();

                try
                {

                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out iPosition))
                    {
                        sachkonto.TypKonto = lineString[iPosition].Replace("\"", "");
                        if (sachkonto.TypKonto.ToLower() != "s")
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_NR", out iPosition))
                    {
                        // KONTO_NR is cut at the first slash and reformatted through double, so
                        // 0480/x becomes 480 before mapping.
                        string[] word = lineString[iPosition].Replace("\"", "").Split('/');

                        sachkonto.AltKonto = word[0];

                        double number;

                        if (double.TryParse(sachkonto.AltKonto, out number))
                        {
                            sachkonto.AltKonto = number.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto,faktoren.KrWechselAktiv);

                        double test;

                        // As with person accounts, a non-numeric mapped number is listed as
                        // Abgelehnt when no chart change is active, and dropped without a hint
                        // when one is.
                        if (double.TryParse(sachkonto.KONTO, out test) == false)
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if(faktoren.KrWechselAktiv == true)
                            {
                                continue;
                            }
                            
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out iPosition))
                    {
                        sachkonto.KURZBEZ = lineString[iPosition].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = lineString[iPosition].Replace("\"", "");
                    }


                    // A dot splits the mapped number into main account and subaccount. For
                    // 1200.01, KONTO becomes 1200 and the Unterkonto is built from 01, the account
                    // text and 1200; the main account's texts are then cleared. Convert.ToInt64 on
                    // Mandant_Nummer_Neu needs a numeric client number, otherwise the row goes to
                    // ErrorResult.
                    string[] sSv = sachkonto.KONTO.Split('.');

                    if (sSv.Length > 1)
                    {
                        sachkonto.KONTO = sSv[0];

                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sSv[1], sachkonto.BEZEICHNUNG, sSv[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    // KONTO_ART is read again here, but TypKonto is set to S below, so every
                    // stored general ledger account carries type S.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_ART", out iPosition))
                    {
                        sachkonto.TypKonto = lineString[iPosition].Replace("\"", "");
                    }                 

                    double testValue;

                    // Sachkonto_Nummern_Erweitern runs only for numeric numbers; other accounts
                    // are stored as they are.
                    if (double.TryParse(sachkonto.KONTO, out testValue))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    sachkonto.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                   
                }
                catch (Exception ex)
                {
                    String message = sachkonto.ErrorResult(ex, lineNumber).ToString();

                    if (message == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            arrayString.Clear();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            //  Aufbereitungsart =  Verrechnungskonto
            if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Skr_Alt is compared as text. For chart 3 or 4, the numbers 9000 and 9002 through
                // 9009, each multiplied by Multiplikator_Sachkonten, are added unless already
                // present. With multiplier 10 that gives 90000 and 90020 up to 90090. The keys are
                // written without leading zeros, in the same form the person-account readers use.
                if (faktoren.Skr_Alt == "3" || faktoren.Skr_Alt == "4")
                {
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(((9000 * faktoren.Multiplikator_Sachkonten)))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9000 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9002 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9002 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9003 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9003 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9004 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9004 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9005 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9005 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9006 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9006 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9007 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9007 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9008 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9008 * faktoren.Multiplikator_Sachkonten)), 0);
                    }

                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9009 * faktoren.Multiplikator_Sachkonten))))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9009 * faktoren.Multiplikator_Sachkonten)), 0);
                    }
                }
            }
        }

        /// <summary>
        /// Import Buchungen
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Kontenblatt_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Turns each journal row into one Buchung in ListeBuchung, kept in file order with no
            // sorting. A row is dropped when KONTO_NR is not mapped, when SkipKonto_Check reports
            // its account, or when Ermitteln_Konto marks it Abgelehnt; only the last case is
            // listed as a hint. Each kept row ends either with BUCHUNGSSL 7 and a range-chosen
            // opening-balance counter account, or with BUCHUNGSSL 4 and the clearing account.
            var arrayString = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int lineNumber = 0;
            
            foreach (string[] lineString in arrayString)
            {
                lineNumber++;

                int iPosition = 0;

                Buchung buchung = new Buchung();
                // Handed to Ermitteln_Konto only; it is not added to any list here.
                Unterkonto unterkonto = new Unterkonto();
                
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_NR", out iPosition))
                    {
                        try
                        {
                            // The part before the first slash goes through Int64, so 01200/x gives
                            // 1200. If that fails, the raw text is kept, so non-numeric accounts
                            // still reach the skip check.
                            string[] word = lineString[iPosition].Replace("\"", "").Split('/');

                            buchung.AltKonto = Convert.ToInt64(word[0]).ToString();
                            
                        }
                        catch (Exception)
                        {
                            buchung.AltKonto = lineString[iPosition].Replace("\"", "");
                        }

                        double number;

                        if (double.TryParse(buchung.AltKonto, out number))
                        {
                            buchung.AltKonto = number.ToString();
                        }

                        // Numeric accounts are checked in Int64 form without leading zeros, the
                        // same form in which the master-data readers write their dictSkipkonten
                        // keys.
                        bool skipKonto = false;

                        if (double.TryParse(buchung.AltKonto, out number))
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

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTO_NR", out iPosition))
                    {
                        try
                        {
                            string[] word = lineString[iPosition].Replace("\"", "").Split('/');

                            // GEGENKONTO is always overwritten at the end of the row, so the
                            // original counter account survives only in AltGegenkonto and
                            // BU_FREIESFELD1.
                            buchung.AltGegenkonto = Convert.ToInt64(word[0]).ToString();
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        }
                        catch (Exception)
                        {
                            buchung.AltGegenkonto = lineString[iPosition].Replace("\"", "");
                            buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_DAT", out iPosition))
                    {
                        buchung.BUCHUNGSDATUMTAG = lineString[iPosition].Replace("\"", "");

                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                        // DateTime.Parse uses the current culture; an unreadable BU_DAT throws and
                        // the row goes to ErrorResult.
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    }
                                          

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_DAT", out iPosition))
                    {
                        buchung.BELEGDATUM = lineString[iPosition].Replace("\"", "");
                        // Runs after BU_DAT has set BUCHUNGSDATUMTAG. BELEGDATUM is converted with
                        // Convert.ToDateTime, so an unreadable document date also fails the row.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG_NR", out iPosition))
                    {
                        buchung.BELEGNR = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGNUMMER2", out iPosition))
                    {
                        buchung.BELEGNR2 = lineString[iPosition].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL", out iPosition))
                    {
                        if(!String.IsNullOrEmpty(lineString[iPosition].Replace("\"","")))
                        {
                            buchung.BetragSoll = Convert.ToDouble(lineString[iPosition].Replace("\"", ""));
                        }
                        
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HABEN", out iPosition))
                    {
                        if (!String.IsNullOrEmpty(lineString[iPosition].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(lineString[iPosition].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SALDO_S_H", out iPosition))
                    {
                        if (!String.IsNullOrEmpty(lineString[iPosition].Replace("\"", "")))
                        {
                            // BETRAG is filled here and copied by the EB_SCHL branch below, so
                            // this column must be read first.
                            buchung.BETRAG = Convert.ToDouble(lineString[iPosition].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("WAEHRUNG", out iPosition))
                    {
                        buchung.WAEHRUNGSID = lineString[iPosition].Replace("\"", "");
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BU_TEXT", out iPosition))
                    {
                        buchung.BUCHUNGSTEXT = lineString[iPosition].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_SATZ", out iPosition))
                    {
                        buchung.BU_FREIESFELD2 = lineString[iPosition].Replace("\"", "");
                        if (buchung.BU_FREIESFELD2.StartsWith("0"))
                        {
                            buchung.BU_FREIESFELD2 = buchung.BU_FREIESFELD2.Replace("0", String.Empty).Replace(",", string.Empty);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_BETRAG", out iPosition))
                    {
                        buchung.BU_FREIESFELD3 = lineString[iPosition].Replace("\"", "");

                        if (buchung.BU_FREIESFELD3.StartsWith("0") && buchung.BU_FREIESFELD3.Replace("0", String.Empty).Replace(",", string.Empty).Length == 0)
                        {
                            buchung.BU_FREIESFELD3 = buchung.BU_FREIESFELD3.Replace("0", String.Empty).Replace(",", string.Empty);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USTKONTO_NR", out iPosition))
                    {
                        if (!String.IsNullOrEmpty(lineString[iPosition].Replace("\"", "")))
                        {
                            try
                            {
                                string[] word = lineString[iPosition].Replace("\"", "").Split('/');
                                buchung.BU_FREIESFELD4 = Convert.ToInt64(word[0]).ToString();

                                if (buchung.BU_FREIESFELD4.StartsWith("0"))
                                {
                                    buchung.BU_FREIESFELD4 = buchung.BU_FREIESFELD4.Replace("0", String.Empty);
                                }

                            }
                            catch (Exception)
                            {
                                buchung.BU_FREIESFELD4 = lineString[iPosition].Replace("\"", "");
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EB_SCHL", out iPosition))
                    {
                        buchung.KennungEB = lineString[iPosition].Replace("\"", "");

                        // An EB_SCHL of x (any case) makes the row an opening balance: BETRAG
                        // moves to BetragSaldovortrag, BUCHUNGSSL becomes 7 and debit and credit
                        // are set to 0. Any other value only fills KennungEB.
                        if (buchung.KennungEB.ToLower() == "x")
                        {
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSoll = 0;
                            buchung.BetragHaben = 0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST_ID", out iPosition))
                    {
                        buchung.BUCH_USTID = lineString[iPosition].Replace("\"", "").Replace(" ", String.Empty);
                        buchung.BUCH_USTID = buchung.BUCH_USTID.Replace("-", string.Empty).Replace(".", string.Empty);
                    }


                    buchung.SortNumber = buchung.Buchungssatznummer + buchung.BELEGNR;


                    //  Verrechnungskonto buchen
                    if (buchung.BUCHUNGSSL == "7")
                    {
                        // Opening balances get their counter account from KONTO's range. Numbers
                        // up to and including Neu_Skr_Bis_Sachkonten get Neu_Skr_Sv_Sach, numbers
                        // inside the inclusive Debitoren range get Neu_Skr_Sv_Deb, and everything
                        // else gets Neu_Skr_Sv_Kred. With Bis_Sachkonten 9999 and Debitoren 10000
                        // to 69999, for example, 1200 gets Sv_Sach, 12000 Sv_Deb and 70000
                        // Sv_Kred. A non-numeric KONTO throws and goes to ErrorResult.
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
                        // Every other row, whatever BUCHUNGSSL it had, is set to 4 and booked
                        // against Neu_Skr_VerrechnungsKonto, matching this provider's
                        // Aufbereitungsart.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }


                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // An OK answer skips the row. Any other answer stops the journal import,
                    // leaving the postings read so far in ListeBuchung.
                    String message = buchung.ErrorResult(ex, lineNumber).ToString();

                    if (message == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            arrayString.Clear();

        }

        #endregion Import
    }
}
