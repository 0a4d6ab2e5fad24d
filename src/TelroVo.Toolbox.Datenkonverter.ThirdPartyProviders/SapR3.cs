/*
 * Implements the SAP R/3 provider: recognising an export folder, building the client master record
 * from index.xml, and reading the exported lists into ThirdPartyProvidersImport. DatenEinlesen
 * finds the files by name, buffers the three balance lists and collects the company codes, then
 * calls the readers in a fixed order. Sachkonten keeps only accounts whose number the balance-list
 * scan put into Dict_Konten_Einzeln, and it fills Dict_Beschriftungen, which SaldenSachkonten
 * reads later for account names. The export files are tab- or semicolon-separated, with eight
 * header lines before the data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class SapR3 : IThirdPartyProvider
    {
        /// <summary>
        /// These members are fixed answers to the IThirdPartyProvider interface. Only Automatically
        /// and Buchungskreisverwaltung can be set; every other member here returns a constant on
        /// each call.
        /// </summary>
        public string Aufbereitungsart{ get { return "BSL 4"; } }
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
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
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return true; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } }
        public int Praefix_Txt_Debitoren_Value { get { return 1 ; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 7 ; } }
        /// <summary>
        /// Callers use the text after the last dot of this value as the provider name, as in
        /// MandantenstammAusWirtschaftsjahr below.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }
        #region Prüfe auf Dateien im ZIP-Verzeichnis

        /// <summary>
        /// Recognises an SAP R/3 export only if all three kinds of file are present: postings
        /// (txw_fi_pos), ledger accounts (txw_glacc) and index.xml. The first two are matched as
        /// substrings of the lower-cased name, so variants such as txw_fi_pos_es also count.
        /// index.xml must match exactly, ignoring case.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The two export tags are matched as substrings, so a name only has to contain them,
            // while index.xml must be the whole file name.
            String txw_glacc_tag = "txw_glacc";
            String txw_fi_pos_tag = "txw_fi_pos";
            String index_xml = "index.xml";

            bool istSachkonto = false;
            bool istFinbu = false;
            bool istIndex = false;

            // Each path is only looked at by name. FileInfo here does not touch the disk, so paths
            // to missing files count as well.
            foreach (var pathFile in FremdanbieterInfos)
            {
                FileInfo fileInfo = new FileInfo(pathFile);

                if (fileInfo.Name.ToLower().Contains(txw_fi_pos_tag))
                {
                    istFinbu = true;
                }
                if (fileInfo.Name.ToLower().Contains(txw_glacc_tag))
                {
                    istSachkonto = true;
                }
                if (fileInfo.Name.ToLower().Equals(index_xml))
                {
                    istIndex = true;
                }
            }
            // An empty sequence, or one that lacks any of the three kinds, returns false.
            return istFinbu && istSachkonto && istIndex;
        }
        #endregion
		
        #region SAP R/3

        /// <summary>
        /// Returns a new one-entry list on each call, so callers may change it without affecting
        /// later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>()
            {
                "SAP R/3"
            };
        }
        /// <summary>
        /// Returns true only when ProviderName is exactly "SAP R/3". The comparison is
        /// case-sensitive.
        /// </summary>
        public bool SetControls(String ProviderName)
        {
            bool ProviderGefunden = false;

            foreach (string Provider in EmbeddedProvider())
            {
                if (Provider == ProviderName)
                {
                    ProviderGefunden = true;
                    break;
                }
            }
            return ProviderGefunden;
        }

        /// <summary>
        /// Builds the client master record from the export. On every path it returns a list with
        /// exactly one entry. A failed check returns that entry with an empty client number and, in
        /// the automatic branch, Result false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            // The method returns this list, and every return path adds exactly one Mandantenstamm
            // to it.
            var mandStaClone = new List<Mandantenstamm>();

            //Analyse - wird das Fremdanbieterformat erkannt?
            var mandantenstamm = new Mandantenstamm();
            // Only manual detection checks the folder format. Automatic detection assumes it was
            // already recognised.
            if (ErkennungArt == "manuell")
            {
                // The outcome of the check is read back from mandantenstamm.Result right after
                // this call.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // Only an "OK" answer ends the method early with an empty client number. Any other
                // answer falls through to the stored master data lookup at the end, with Result
                // still false and the client number unchanged.
                string returnName = analyse.ErrorResult(ProviderName).ToString();
                if (returnName == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandStaClone.Add(mandantenstamm);
                    return mandStaClone;
                }
            }
            else
            {
                var list = new List<string>();
                // Searches every subfolder of PathZeitraum, so the count below covers the whole
                // tree and not only the top folder.
                list = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // More than one index.xml below the folder means several financial years were
                // supplied together. This is refused.
                if (list.Count > 1)
                {
                    // The count of index.xml files and the provider name are passed on, and the
                    // entry is returned with Result false.
                    string returnName = mandantenstamm.Error_AnzahlJahre_Result(list.Count, NameDerKlasse.Split('.').Last()).ToString();
                    list.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandStaClone.Add(mandantenstamm);
                    return mandStaClone;
                }

                //Sind die Dateien vorhanden, damit der Datenabruf möglich wird?
                if (list.Count == 0)
                {
                    // With no index.xml there is no company name to read, so the user is told and
                    // the entry comes back with Result false.
                    MessageBox.Show("Die Datenausgabe ist unvollständig. Es fehlt die Datei index.xml.", "SAP R/3", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    list.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandStaClone.Add(mandantenstamm);
                    return mandStaClone;
                }

                try
                {
                    // Each DataSupplier element gives the company name.
                    foreach (string xml in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo fileInfo = new FileInfo(xml);
                        string txw_glacc_dir = fileInfo.Directory.Name;

                        List<string> RecList = new List<string>();
                        XmlDocument xd = new XmlDocument();
                        xd.Load(fileInfo.FullName);
                        // GetElementsByTagName searches all descendants of the root, not only its
                        // direct children.
                        XmlNodeList xnl = xd.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int xnl_i = 0; xnl_i <= xnl.Count - 1; xnl_i++)
                        {
                            // Removing every "/" turns closing tags into opening ones, so the name
                            // ends up between two "<Name>" markers. It also removes any slash
                            // inside the name itself.
                            RecList.Add(xnl[xnl_i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < RecList.Count; i++)
                        {
                            string[] ArrayA = { "<Name>", "<Location>", "<Comment>" };
                            // For "<Name>A &amp; B<Name><Location>…", element 1 is "A &amp; B",
                            // which becomes "A und B". If there are several DataSupplier entries,
                            // the last one wins.
                            string[] ArrayB = RecList[i].Split(ArrayA, StringSplitOptions.None);

                            // This needs a "<Name>" marker in the entry. Without it the index is
                            // out of range, and the catch below shows the message while keeping
                            // any fields already set.
                            mandantenstamm.Name1 = ArrayB[1].Replace("&amp;", "und");
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
                            // Records the folder that holds index.xml as the export folder for
                            // later steps.
                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (System.Exception em)
                {
                    // An exception is shown to the user but does not stop the method. The entry is
                    // still returned, with whatever fields were filled before the error.
                    MessageBox.Show(em.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            //Mandantenstamm aus Stammdatenbank
            var pfadStammdatenbank = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories);
            var listStammdatenbank = pfadStammdatenbank.ToList<string>();
            if (listStammdatenbank.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listStammdatenbank);
            }
            mandStaClone.Add(mandantenstamm);
            return mandStaClone;
        }
		
        #region Lesen der csv-Datei

        /// <summary>
        /// Scans the import folder, collects the balance lists and the paths to the master and
        /// posting files, then imports them. The order of the calls below matters: the balance
        /// lists fill Dict_Konten_Einzeln during the scan, and the ledger account import then
        /// filters by it.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,
                                  Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region Dateispeicherplatz und Liste initialisieren

            FileInfo fiPath;

            string pathSachkonten = String.Empty;
            string pathDebitoren = String.Empty;
            string pathKreditoren = String.Empty;
            string pathBuchungen = String.Empty;
            string pathVerdichtungskonten = String.Empty;

            List<string> List_Buchungskreisnummern = new List<string>();
            List<string> List_Saldenliste_Sachkonten = new List<string>();
            List<string> List_Saldenliste_Debitoren = new List<string>();
            List<string> List_Saldenliste_Kreditoren = new List<string>();

            #endregion

            #region Suche nach Datenpfaden 

            // Every file below Path_Import is visited, whatever its extension. Each name is
            // lower-cased once and tested against the tags below.
            foreach (var pathFile in Directory.EnumerateFiles(faktoren.Path_Import, "*.*", System.IO.SearchOption.AllDirectories))
            {
                fiPath = new FileInfo(pathFile);
                var name = fiPath.Name.ToLower();

                // The else-if order decides which file type claims a name. Files ending in "_mt"
                // and xlsx copies are ignored. If several files match, the last one enumerated
                // wins.
                if ((name.Contains("txw_cust_es") || name.Contains("txw_cust") || name.Contains("txw_cust_e1_eS")) )
                {
                    // Each customer, vendor or ledger master path is only kept when its import
                    // option is switched on. Otherwise the string stays empty and the matching
                    // reader is never called.
                    if (!name.Contains("txw_cust_e1_es_mt") && !name.Contains("xlsx") && faktoren.Chk_Debitoren)
                    {
                        pathDebitoren = fiPath.FullName;
                    }
                    
                }
                else if (name.Contains("txw_vendor_es") || name.Contains("txw_vendor"))
                {
                    if (!name.Contains("txw_vendor_es_mt") && !name.Contains("xlsx") && faktoren.Chk_Kreditoren)
                    {
                        pathKreditoren = fiPath.FullName;
                    }
                }
                else if (name.Contains("txw_glacc_es") || name.Contains("txw_glacc"))
                {
                    if (!name.Contains("txw_glacc_es_mt") && !name.Contains("xlsx") && faktoren.Chk_Sachkonten)
                    {
                        pathSachkonten = fiPath.FullName;
                    }
                }
                else if (name.Contains("txw_bbacc"))
                {
                    if (!name.Contains("txw_bbacc_mt") && !name.Contains("xlsx") && faktoren.Chk_Saldenlisten)
                    {
                        String pathSaldenliste_Sachkonten = fiPath.FullName;
                        // An exception anywhere in this block ends the reading of this file and
                        // shows a message. Lines already appended stay in the list and are still
                        // passed to SaldenSachkonten.
                        try
                        {
                            // Lines are appended, so with several matching files the list grows,
                            // and the loop below runs over the whole combined list again from
                            // index 8. Dict_Konten_Einzeln ignores repeated keys and Distinct
                            // later removes repeated company codes.
                            List_Saldenliste_Sachkonten.AddRange(File.ReadAllLines(pathSaldenliste_Sachkonten, encoding).ToList());
                            // Data rows start at index 8, after eight header lines.
                            for (int i = 8; i < List_Saldenliste_Sachkonten.Count; i++)
                            {
                                string[] Arr_Saldenliste;
                                string buchungskreis;
                                string altnummer;
                                try
                                {
                                    // Same parsing fallback as for the balance rows elsewhere:
                                    // tab-separated with quotes first, then without quotes if the
                                    // parser throws.
                                    var stringReader = new StringReader(List_Saldenliste_Sachkonten[i]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    // Lines the parser returns as null are skipped before any
                                    // column is read.
                                    if (Arr_Saldenliste == null) continue;
                                    for (int j = 0; j < Arr_Saldenliste.Length; j++)
                                    {
                                        Arr_Saldenliste[j] = Arr_Saldenliste[j]?.Replace(@"""", "");
                                    }
                                }
                                catch (System.Exception)
                                {
                                    var stringReader = new StringReader(List_Saldenliste_Sachkonten[i]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    if (Arr_Saldenliste == null) continue;
                                    for (int j = 0; j < Arr_Saldenliste.Length; j++)
                                    {
                                        Arr_Saldenliste[j] = Arr_Saldenliste[j]?.Replace(@"""", "");
                                    }
                                }
                                // A single field means there was no tab in the line, so it is
                                // split on semicolons instead.
                                if (Arr_Saldenliste.Length == 1)
                                {
                                    Arr_Saldenliste = null;
                                    var stringReader = new StringReader(List_Saldenliste_Sachkonten[i]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { ";" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                }
                                // Only rows whose first column is numeric are data rows.
                                if (Int64.TryParse(Arr_Saldenliste[0], out long temp))
                                {
                                    // Rows with a value below 1 in column 2 are ignored. Column 4
                                    // becomes an account key and column 1 a company code. Both are
                                    // passed through Int64, which drops leading zeros, so
                                    // "0001000" becomes "1000".
                                    if (Arr_Saldenliste.Length > 2 && Int64.TryParse(Arr_Saldenliste[2], out long wj) && wj >= 1)
                                    {
                                        buchungskreis = Convert.ToInt64(Arr_Saldenliste[4]).ToString();
                                        altnummer = Convert.ToInt64(Arr_Saldenliste[1]).ToString();
                                        if (buchungskreis != "")
                                        {
                                            // Each data row adds its company code here, so the raw
                                            // list holds one entry per row before duplicates are
                                            // removed.
                                            List_Buchungskreisnummern.Add(altnummer);
                                        }
                                        if (!Dict_Konten_Einzeln.ContainsKey(buchungskreis))
                                        {
                                            // Each distinct account key is stored once, with the
                                            // key as its value. Sachkonten later looks keys up in
                                            // the same form.
                                            Dict_Konten_Einzeln.Add(buchungskreis, buchungskreis);
                                        }
                                    }
                                }
                            }
                            // Each company code is counted once, in string order.
                            List_Buchungskreisnummern = List_Buchungskreisnummern.Distinct().ToList();
                            List_Buchungskreisnummern = List_Buchungskreisnummern.OrderBy(q => q).ToList();
                            // The number of distinct company codes found in the ledger balance
                            // list is handed to the other steps through faktoren.
                            faktoren.Anzahl_Buchungskreise_Alt = List_Buchungskreisnummern.Count;
                        }
                        catch (System.Exception em)
                        {
                            MessageBox.Show(em.Message, "Hinweis Import Saldenliste Sachkonten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Contains("txw_bbcus"))
                {
                    if (!name.Contains("txw_bbcus_mt") && !name.Contains("xlsx") && faktoren.Chk_Saldenlisten)
                    {
                        String pathSaldenliste_Debitoren = fiPath.FullName;
                        try
                        {
                            // The customer lines are stored unchanged. Only the check below runs
                            // on them here.
                            List_Saldenliste_Debitoren.AddRange(File.ReadAllLines(pathSaldenliste_Debitoren, encoding).ToList());
                            // This loop only checks that column 3 is numeric. The lines themselves
                            // are used later by SaldenDebitoren.
                            for (int k = 8; k < List_Saldenliste_Debitoren.Count; k++)
                            {
                                string[] Arr_Saldenliste;
                                try
                                {
                                    var stringReader = new StringReader(List_Saldenliste_Debitoren[k]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    if (Arr_Saldenliste == null) continue;
                                    for (int m = 0; m < Arr_Saldenliste.Length; m++)
                                    {
                                        Arr_Saldenliste[m] = Arr_Saldenliste[m]?.Replace(@"""", "");
                                    }
                                }
                                catch (System.Exception)
                                {
                                    var stringReader = new StringReader(List_Saldenliste_Debitoren[k]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    if (Arr_Saldenliste == null) continue;
                                    for (int m = 0; m < Arr_Saldenliste.Length; m++)
                                    {
                                        Arr_Saldenliste[m] = Arr_Saldenliste[m]?.Replace(@"""", "");
                                    }
                                }
                                if (Int64.TryParse(Arr_Saldenliste[0], out long temp))
                                {
                                    // Throws for a non-numeric column 3, which ends reading this
                                    // file and shows the message.
                                    Convert.ToInt64(Arr_Saldenliste[3]);
                                }
                            }
                        }
                        catch (System.Exception em)
                        {
                            MessageBox.Show(em.Message, "Hinweis Import Saldenliste Debitoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Contains("txw_bbven"))
                {
                    if (!name.Contains("txw_bbven_mt") && !name.Contains("xlsx") && faktoren.Chk_Saldenlisten)
                    {
                        String pathSaldenliste_Kreditoren = fiPath.FullName;
                        try
                        {
                            // Vendor lines are kept as read, whatever the check below finds for
                            // later rows.
                            List_Saldenliste_Kreditoren.AddRange(File.ReadAllLines(pathSaldenliste_Kreditoren, encoding).ToList());
                            // This loop only checks that column 3 is numeric. The lines themselves
                            // are used later by SaldenKreditoren.
                            for (int l = 8; l < List_Saldenliste_Kreditoren.Count; l++)
                            {
                                string[] Arr_Saldenliste;
                                try
                                {
                                    var stringReader = new StringReader(List_Saldenliste_Kreditoren[l]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    if (Arr_Saldenliste == null) continue;
                                    for (int n = 0; n < Arr_Saldenliste.Length; n++)
                                    {
                                        Arr_Saldenliste[n] = Arr_Saldenliste[n]?.Replace(@"""", "");
                                    }
                                }
                                catch (System.Exception)
                                {
                                    var stringReader = new StringReader(List_Saldenliste_Kreditoren[l]);
                                    var parser = new TextFieldParser(stringReader);
                                    parser.Delimiters = new string[] { @"	" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    Arr_Saldenliste = parser.ReadFields();
                                    parser.Dispose();
                                    stringReader.Dispose();
                                    stringReader = null;
                                    if (Arr_Saldenliste == null) continue;
                                    for (int n = 0; n < Arr_Saldenliste.Length; n++)
                                    {
                                        Arr_Saldenliste[n] = Arr_Saldenliste[n]?.Replace(@"""", "");
                                    }
                                }
                                if (Int64.TryParse(Arr_Saldenliste[0], out long temp))
                                {
                                    // As for customers, a row with a numeric first column must
                                    // also have a numeric column 3, or reading this file stops
                                    // with the vendor message.
                                    Convert.ToInt64(Arr_Saldenliste[3]);
                                }
                            }
                        }
                        catch (System.Exception em)
                        {
                            MessageBox.Show(em.Message, "Hinweis Import Saldenliste Kreditoren", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Contains("txw_fi_pos_es") || name.Contains("txw_fi_pos"))
                {
                    // The posting file is located even when postings are deselected, because the
                    // summary accounts are read from it.
                    if (!name.Contains("txw_fi_pos_es_mt") && !name.Contains("xlsx"))
                    {
                        pathVerdichtungskonten = fiPath.FullName;

                        // Only this path depends on the postings option. The summary account path
                        // above is kept either way.
                        if (faktoren.Chk_Buchungen)
                        {
                            pathBuchungen = fiPath.FullName;
                        }
                    }
                }
            }
            #endregion

            if (!string.IsNullOrEmpty(pathVerdichtungskonten))
            {
                // Summary accounts are read first, before any master or balance data.
                Verdichtungskonten(pathVerdichtungskonten, faktoren, kontenrahmen_Alt);
            }
            if (!string.IsNullOrEmpty(pathSachkonten))
            {
                // Runs after the scan, so the balance-list account keys in Dict_Konten_Einzeln are
                // already there to filter against.
                Sachkonten(pathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(pathDebitoren))
            {
                // Customers and vendors are only read when their path was found, which already
                // required their import option.
                Debitoren(pathDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(pathKreditoren))
            {
                Kreditoren(pathKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            
            // These always run, including on empty lists when no balance list was found.
            SaldenSachkonten(List_Saldenliste_Sachkonten, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // All three balance readers get the same sorted company code list from the ledger
            // balance list.
            SaldenDebitoren(List_Saldenliste_Debitoren, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            SaldenKreditoren(List_Saldenliste_Kreditoren, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            
            // Mode 0 imports individual postings. Mode 1 builds opening postings from the balance
            // lists instead.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // In mode 0, SaldenSachkonten has already added carry-forward postings to
                // ListeBuchung, so the matched individual postings come after them.
                if (!string.IsNullOrEmpty(pathBuchungen))
                {
                    BuchungenMatching(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Mode 1 uses the same buffered lines as the balance readers above. Values of
                // Aufbereitung_Buchungssatz other than 0 or 1 add no postings at this step.
                Buchungen_SaldenSachkonten(List_Saldenliste_Sachkonten, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Buchungen_SaldenDebitoren(List_Saldenliste_Debitoren, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Buchungen_SaldenKreditoren(List_Saldenliste_Kreditoren, List_Buchungskreisnummern, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        #region Import Sachkonten

        /// <summary>
        /// Imports the general ledger master file. Only accounts that also appear in a balance list
        /// are kept, so this must run after the file scan in DatenEinlesen has filled
        /// Dict_Konten_Einzeln.
        /// </summary>
        private void Sachkonten(string pathSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Counts every physical line read, including blank ones, and is passed to ErrorResult
            // as the line number.
            var zeile = 0;           
            // The master file is read as UTF-8, while the balance lists in DatenEinlesen use the
            // class's encoding field.
            using (StreamReader sachkonto = new StreamReader(pathSachkonten, Encoding.UTF8))
            {
                string line = sachkonto.ReadLine();
                while (line != null)
                {
                    // Blank lines are skipped but still counted, so the line number stays in step
                    // with the file.
                    if (string.IsNullOrEmpty(line))
                    {
                        zeile++;
                        line = sachkonto.ReadLine();
                        continue;
                    }
                    // The first eight physical lines are the export header. Blank lines are
                    // counted too, so a blank line inside the header still uses up one of the
                    // eight.
                    if (zeile <= 7)
                    {
                        zeile++;
                        line = sachkonto.ReadLine();
                        continue;
                    }
                                        
                    // After the eight header lines zeile is 8, so the first data line, the ninth
                    // in the file, is reported as 9.
                    zeile++;
                    // A fresh account and sub-account object is built for each line, so nothing
                    // carries over from the previous line.
                    var s0010 = new Sachkonto();
                    var unterkonto = new Unterkonto();
                    string[] Arr_Sachkonto;
                    // First try tab-separated fields with quotes. If that throws on a stray quote,
                    // the catch reads the same line again with quoting off.
                    try
                    {
                        var stringReader = new StringReader(line);
                        var parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { @"	" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        Arr_Sachkonto = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (System.Exception)
                    {
                        var stringReader = new StringReader(line);
                        var parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { @"	" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        Arr_Sachkonto = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    // A single field means the line had no tabs, so it is read again as a
                    // semicolon-separated line.
                    if (Arr_Sachkonto.Length == 1)
                    {
                        Arr_Sachkonto = null;
                        var stringReader = new StringReader(line);
                        var parser = new TextFieldParser(stringReader);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        Arr_Sachkonto = parser.ReadFields();
                        parser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    // The parsing above lies outside this try, so an exception from the fallback
                    // parse leaves the method instead of reaching ErrorResult.
                    try
                    {
                        s0010.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        s0010.MANDANT = faktoren.Mandant_Nummer_Neu;
                        //nummerische Kontonummer
                        if (Arr_Sachkonto == null) { line = sachkonto.ReadLine(); continue; }
                        // Column 1 must be an integer once quotes are removed. Any other line,
                        // such as a stray title row, is skipped.
                        if (!Int64.TryParse(Arr_Sachkonto[1].Replace(@"""", ""), out long temp)) { line = sachkonto.ReadLine(); continue; }
                        // Account numbers below 2000 are never imported as general ledger
                        // accounts.
                        if (Convert.ToInt64(Arr_Sachkonto[1]) < 2000) { line = sachkonto.ReadLine(); continue; }
                        s0010.AltKonto = Arr_Sachkonto[1].Replace(@"""", string.Empty);
                        // Parsing as a number drops leading zeros, so "0004711" becomes "4711".
                        // This is the form used as a key in Dict_Konten_Einzeln.
                        if (Double.TryParse(s0010.AltKonto, out double number))
                        {
                            s0010.AltKonto = number.ToString();
                        }
                        // Converts the old number, with KrWechselAktiv passed on, into the number
                        // the new chart of accounts uses.
                        s0010.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(s0010.AltKonto, faktoren.KrWechselAktiv);
                        // The converted number is not numeric. Without a chart-of-accounts change
                        // the record is marked as rejected and listed for the user. With a change
                        // it is dropped without notice.
                        if (!Double.TryParse(s0010.KONTO, out double per))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                s0010.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(s0010);
                                line = sachkonto.ReadLine();
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                line = sachkonto.ReadLine();
                                continue;
                            }
                        }
                        String pr;
                        // Accounts that have no entry in a balance list are skipped.
                        if (!Dict_Konten_Einzeln.TryGetValue(s0010.AltKonto, out pr))
                        {
                            line = sachkonto.ReadLine();
                            continue;
                        }
                        //Kontonummer aus Datei übernehmen
                        s0010.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(s0010.AltKonto, faktoren.KrWechselAktiv);
                        // Column 2 is taken as the short name and column 3 as the long name, both
                        // without quotes and trailing spaces.
                        s0010.KURZBEZ = Arr_Sachkonto[2].Replace(@"""", "").TrimEnd();
                        s0010.BEZEICHNUNG = Arr_Sachkonto[3].Replace(@"""", "").TrimEnd();
                        // A dot in the converted number marks a sub-account. For example, "1200.3"
                        // keeps "1200" as the account, and the sub-account is built from "3" and
                        // the name. The names are then cleared on the main account.
                        string[] Array = s0010.KONTO.Split('.');
                        if (Array.Length > 1)
                        {
                            s0010.KONTO = Array[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Array[1], s0010.BEZEICHNUNG, Array[0]);
                            s0010.KURZBEZ = "";
                            s0010.BEZEICHNUNG = "";
                        }


                        // Only a numeric account number is extended. A sub-account number was cut
                        // at the dot above, so it is numeric by now.
                        if (double.TryParse(s0010.KONTO, out double va))
                        {
                            s0010.Sachkonto_Nummern_Erweitern(s0010, faktoren);
                        }
                        // Ledger accounts are typed "S", the same type that SaldenSachkonten gives
                        // their balance records.
                        s0010.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(s0010);
                        // Only the first short name seen for an account number is kept.
                        if (!Dict_Beschriftungen.ContainsKey(s0010.KONTO))
                        {
                            // The key is KONTO as it stands after Sachkonto_Nummern_Erweitern.
                            // SaldenSachkonten looks names up by its own KONTO, so both must agree
                            // for a balance record to get a name.
                            Dict_Beschriftungen.Add(s0010.KONTO, s0010.KURZBEZ);
                        }
                        // A sub-account is only stored when its SATZARTUKTO equals "UK". For a
                        // line without a dot it stays a fresh object.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    catch (System.Exception em)
                    {
                        // ErrorResult lets the user either skip the faulty line ("OK") or stop.
                        // Stopping returns at once, so the list is neither deduplicated nor
                        // sorted.
                        var result = s0010.ErrorResult(em, zeile).ToString();
                        if (result == "OK")
                        {
                            line = sachkonto.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    line = sachkonto.ReadLine();
                }
            }
            // Distinct uses the equality that the Sachkonto type defines.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Sorts numerically, so "900" comes before "1200". This throws if any KONTO is not a
            // whole number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
        #endregion
        #endregion
    }
}
