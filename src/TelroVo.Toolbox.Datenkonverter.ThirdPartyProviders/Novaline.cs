using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class Novaline : IThirdPartyProvider
    {
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        private const string txt_Sachkonten_csv = "sachkonten.csv";
        private const string txt_index_xml = "index.xml";
        private const string txt_Debitoren_csv = "debitoren.csv";
        private const string txt_Kreditoren_csv = "kreditoren.csv";
        private const string txt_Dtb_Mandat2_csv = "dtb_mandant2.csv";

        private const string txt_Sachkonten = "sachkonten.csv";
        private const string txt_Adressen = "adressen.csv";
        private const string txt_Debitoren = "debitoren.csv";
        private const string txt_Kreditoren = "kreditoren.csv";
        private const string txt_Buchungen = "buchungen.csv";

        //####################  IHS-Formular  ####################
        public string Aufbereitungsart => "BSL 4";

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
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
        public bool FreieFelder => false;

        public bool skipKonten_Standard => false;

        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        //####################  IHS-Formular  ####################



        public string NameDerKlasse => this.ToString();

        /// <summary>
        /// Recognises the export only when some file name contains each of the four markers:
        /// booking journal, chart of accounts, country master and index file. The match is a
        /// substring test on the lower-cased name, so a file like "alt_buchungen.csv" also counts,
        /// and two markers in one name satisfy both.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string txt_Sachkonten_csv = "sachkonten.csv";
            string txt_Buchungen_csv = "buchungen.csv";
            string txt_Stamm_staaten_csv = "staaten.csv";
            string txt_index_xml = "index.xml";

            bool Result_Sachkonten_csv = false;
            bool Result_Buchungen_csv = false;
            bool Result_Stamm_Staaten_csv = false;
            bool Result_index_xml = false;

            foreach (string datei in FremdanbieterInfos)
            {
                FileInfo DateiInf = new FileInfo(datei);

                if (DateiInf.Name.ToLower().Contains(txt_Buchungen_csv))
                    Result_Buchungen_csv = true;

                if (DateiInf.Name.ToLower().Contains(txt_Sachkonten_csv))
                    Result_Sachkonten_csv = true;

                if (DateiInf.Name.ToLower().Contains(txt_index_xml))
                    Result_index_xml = true;

                if (DateiInf.Name.ToLower().Contains(txt_Stamm_staaten_csv))
                    Result_Stamm_Staaten_csv = true;

            }

            // An empty file list always returns false, because every flag starts false and only a
            // matching name sets it.
            return Result_Buchungen_csv && Result_Sachkonten_csv && Result_Stamm_Staaten_csv && Result_index_xml ? true : false;
        }

        public List<string> EmbeddedProvider()
        {
            List<string> NameProvider = new List<string>() { "Novaline" };
            return NameProvider;
        }

        /// <summary>
        /// Returns true only when the given name equals an entry of EmbeddedProvider exactly; the
        /// comparison is case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Result = false;
            foreach (string name in EmbeddedProvider())
            {
                if (name == ProviderName)
                {
                    Result = true;
                    break;
                }
            }
            return Result;
        }

        /// <summary>
        /// Builds exactly one client master record per call and always returns a list with that
        /// single entry. A blank Mandantennummer in that entry signals that detection failed or was
        /// refused.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();
            List<string> LaengePersonenkonten = new List<string>();

            Mandantenstamm mandantenstamm = new Mandantenstamm();
            //Quick Check
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else
                mandantenstamm.Result = true;

            // With manual detection the check can leave Result false. An empty list comes back
            // when the error dialog does not return "OK", so callers must handle a list with no
            // entries.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    MandantenstammListe.Add(mandantenstamm);
                    return MandantenstammListe;
                }
            }
            else
            {
                List<string> directories = new List<string>();
                // More than one chart-of-accounts file under the period folder means several
                // fiscal years were exported. Only a single year is accepted, so the record is
                // returned blank and marked failed.
                directories = Directory.EnumerateFiles(PathZeitraum, txt_Sachkonten_csv.ToLower(), SearchOption.AllDirectories).ToList();
                if (directories.Count > 1)
                {
                    var Ergebnis = mandantenstamm.Error_AnzahlJahre_Result(directories.Count, NameDerKlasse.Split('.').Last());
                    directories.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    MandantenstammListe.Add(mandantenstamm);
                    return MandantenstammListe;
                }

                try
                {
                    // Every index.xml found overwrites the same record, so with several index
                    // files the last one enumerated wins.
                    foreach (string indexDatei in Directory.EnumerateFiles(PathZeitraum, txt_index_xml, System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo index_File = new FileInfo(indexDatei);
                        string index_Verzeichnis = index_File.Directory.Name;
                        List<string> dataSupplierListe = new List<string>();


                        XmlDocument doc = new XmlDocument();



                        doc.Load(index_File.FullName);
                        XmlElement root = doc.DocumentElement;
                        XmlNodeList nodes = root.GetElementsByTagName("DataSupplier");


                        for (int i = 0; i < nodes.Count; i++)
                        {
                            // Slashes are removed so closing tags such as "</Name>" turn into
                            // "<Name>". The split below can then cut on opening tags only.
                            dataSupplierListe.Add(nodes[i].InnerXml.Replace("/", ""));

                        }


                        for (int i = 0; i < dataSupplierListe.Count; i++)
                        {
                            string[] teilen;
                            // Assumes each DataSupplier holds Name, Location and Comment in that
                            // order. Splitting
                            // "<Name>A<Name><Location>B<Location><Comment>C<Comment>" gives A at
                            // index 1, B at 3 and C at 5. Any other order or a missing tag throws
                            // here, and the outer catch reports it in a message box.
                            teilen = dataSupplierListe[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // The escaped ampersand is replaced by the word "und", so "A &amp; B"
                            // becomes "A und B" in the client name.
                            string NameMandant = teilen[1].Replace("&amp;", "und");
                            string Location = teilen[3];
                            string Comment = teilen[5];

                            mandantenstamm.Name1 = NameMandant;
                            mandantenstamm.Kurzbezeichnung = NameMandant;
                            mandantenstamm.Ort = Location;
                        }

            

                        List<string> urlListe = new List<string>();
                        try
                        {
                            root = doc.DocumentElement;
                            nodes = root.GetElementsByTagName("URL");

                            for (int i = 0; i <= nodes.Count - 1; i++)
                            {
                                urlListe.Add(nodes[i].InnerXml);
                            }
                            // The URLs are sorted so the period search below walks the tables in
                            // name order. The first table matching "K" therefore decides the
                            // fiscal year.
                            urlListe = urlListe.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {
                        }


                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> zeitraumListe = new List<Zeitraum>();

                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(index_File.FullName);

                        //<Media>
                        XmlNodeList tableNodes = root.SelectNodes("//Media//Table");

                        try
                        {
                            for (int i = 0; i <= urlListe.Count - 1; i++)
                            {
                                foreach (XmlNode nodes_Table in tableNodes)
                                {
                                    // Links each Table to its URL and takes the first Validity
                                    // child that has both From and To. Children missing either one
                                    // are skipped.
                                    if ((nodes_Table.SelectSingleNode("URL").InnerText ?? "") == (urlListe[i] ?? "") && nodes_Table.SelectSingleNode("Validity") != null)

                                        foreach (XmlNode kidNode in nodes_Table.SelectSingleNode("Validity").ChildNodes)
                                        {
                                            zeitraum = new Zeitraum()
                                            {
                                                Datei = urlListe[i]

                                            };
                                            try
                                            {
                                                zeitraum.Anfang = kidNode.SelectSingleNode("From").InnerText;
                                                zeitraum.Ende = kidNode.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                continue;
                                            }
                                            zeitraumListe.Add(zeitraum);
                                            break;
                                        }
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }

                        List<string> WJ = new List<string>();
                        foreach (var z in zeitraumListe)
                        {
                            // The fiscal year is taken from the first table whose file name
                            // contains an upper-case "K". If no such table exists, WJ stays empty,
                            // WJ[0] throws, and the outer catch shows the message.
                            if (z.Datei.Contains("K"))
                            {
                                WJ.Add(z.Anfang + ";" + z.Ende);
                                break;
                            }
                        }

                        string[] Zeitraum_Teilen = WJ[0].Split(new char[] { ';' });
                        mandantenstamm.WjBeginn = Zeitraum_Teilen[0];
                        mandantenstamm.WjEnde = Zeitraum_Teilen[1];

                        // Expects the dates as day.month.year. For example, "01.01.2023" gives day
                        // "01", month "01" and year "2023", and the year also becomes Jahr.
                        string[] WJ_BeginnEnde = mandantenstamm.WjBeginn.Split(new char[] { '.' });
                        mandantenstamm.WjBeginnTag = WJ_BeginnEnde[0];
                        mandantenstamm.WjBeginnMonat = WJ_BeginnEnde[1];
                        mandantenstamm.WjBeginnJahr = WJ_BeginnEnde[2];
                        mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                        string[] WJ_BeginnEnde2 = mandantenstamm.WjEnde.Split(new char[] { '.' });
                        mandantenstamm.WjEndeTag = WJ_BeginnEnde2[0];
                        mandantenstamm.WjEndeMonat = WJ_BeginnEnde2[1];
                        mandantenstamm.WjEndeJahr = WJ_BeginnEnde2[2];



                        mandantenstamm.PathOriginalFibu = index_File.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }

                }
                catch (Exception ex)
                {
                    // Errors in the index part are only shown to the user; processing continues
                    // with whatever was filled in so far.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                try
                {
                    List<string> SaldenSkr = new List<string>();
                    List<string> SaldenP_Debs = new List<string>();
                    List<string> SaldenP_Kreds = new List<string>();
                    List<string> PB_Debs = new List<string>();
                    List<string> PB_Kreds = new List<string>();
                    List<string> DavLaenge = new List<string>();
                    List<int> daveLaengenList = new List<int>();
                    List<int> kredLaengenList = new List<int>();
                    List<int> laengenList = new List<int>();


                    //Sachkonten
                    SaldenSkr = Directory.EnumerateFiles(PathZeitraum, txt_Sachkonten_csv.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (SaldenSkr.Count > 0)
                    {
                        // In the chart-of-accounts export, column 3 holds the account name and
                        // column 0 the account number. Each search below takes the first row whose
                        // name starts with the given text; row 0 is the header.
                        int Konto_Index = 3;
                        int Saldo_Index = 0;
                        string Bank = string.Empty; string Forderungen = string.Empty; string Geldtransit = string.Empty;
                        string Kasse = string.Empty; string EDV = string.Empty; string Saldenvortraege = string.Empty; string Verbindlichkeiten = string.Empty;

                        PB_Debs = File.ReadAllLines(SaldenSkr[0], encoding).ToList();
                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                // Going through Int64 removes leading zeros, so "0001200" becomes
                                // "1200". A non-numeric value throws and aborts the whole length
                                // analysis through the catch below.
                                Bank = Convert.ToString(Convert.ToInt64(Bank));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Forderungen = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                Forderungen = Convert.ToString(Convert.ToInt64(Forderungen));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Geldtransit = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                Geldtransit = Convert.ToString(Convert.ToInt64(Geldtransit));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDV = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                EDV = Convert.ToString(Convert.ToInt64(EDV));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            // The match text is compared against a lower-cased name, so it must
                            // itself be lower case and include the umlaut as written.
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                Saldenvortraege = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                Saldenvortraege = Convert.ToString(Convert.ToInt64(Saldenvortraege));
                                break;
                            }
                        }

                        for (int i = 1; i < PB_Debs.Count; i++)
                        {
                            if (PB_Debs[i].Split('\t').ElementAt(Konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                Verbindlichkeiten = PB_Debs[i].Split('\t').ElementAt(Saldo_Index).Replace("\"", string.Empty);
                                Verbindlichkeiten = Convert.ToString(Convert.ToInt64(Verbindlichkeiten));
                                break;
                            }
                        }

                        // Account numbers not found stay empty strings when passed on.
                        mandantenstamm.SkrParameter(mandantenstamm, Bank, Forderungen, Geldtransit, Kasse, EDV, Saldenvortraege, Verbindlichkeiten);
                    }

                    //Debitoren
                    //Laenge Personenkonten
                    SaldenP_Debs = Directory.EnumerateFiles(PathZeitraum, txt_Debitoren_csv.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (SaldenP_Debs.Count > 0)
                    {
                        DavLaenge = File.ReadAllLines(SaldenP_Debs[0], encoding).ToList();
                        foreach (var zeile in DavLaenge.Skip(1))
                        {
                            // Numeric account numbers are normalised through double to drop
                            // leading zeros before their length is measured. For example, "010001"
                            // counts as length 5. Non-numeric values keep their raw length.
                            string cmp = zeile.Split('\t').ElementAt(0).Replace("\"", string.Empty);
                            double d;
                            if (double.TryParse(cmp, out d))
                                cmp = d.ToString();

                            daveLaengenList.Add(cmp.Length);
                            // laengenList gathers customer and supplier lengths together, so the
                            // combined length check sees both files.
                            laengenList.Add(cmp.Length);
                        }
                    }

                    //Kreditoren
                    //Laenge Personenkonten
                    SaldenP_Kreds = Directory.EnumerateFiles(PathZeitraum, txt_Kreditoren_csv.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (SaldenP_Kreds.Count > 0)
                    {
                        PB_Kreds = File.ReadAllLines(SaldenP_Kreds[0], encoding).ToList();
                        foreach (var zeile in PB_Kreds.Skip(1))
                        {
                            string cmp = zeile.Split('\t').ElementAt(0).Replace("\"", string.Empty);
                            double d;
                            if (double.TryParse(cmp, out d))
                                cmp = d.ToString();

                            kredLaengenList.Add(cmp.Length);
                            laengenList.Add(cmp.Length);
                        }
                    }

                    mandantenstamm.Personen_Laengen(mandantenstamm, daveLaengenList, kredLaengenList, laengenList);
                    // Personen_Laengen can reject the lengths. In that case the record is returned
                    // blank without reading the client file.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        MandantenstammListe.Add(mandantenstamm);
                        return MandantenstammListe;
                    }

                    daveLaengenList.Clear();
                    kredLaengenList.Clear();
                    laengenList.Clear();
                    SaldenP_Kreds.Clear();
                    PB_Kreds.Clear();
                    SaldenP_Debs.Clear();
                    DavLaenge.Clear();
                    SaldenSkr.Clear();
                    PB_Debs.Clear();
                }
                catch (Exception)
                {
                }
            }

            // Marks the lengths as determined only when the analysis actually produced a value.
            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";

            // The optional client data file fills in stored master data last, so it can override
            // values set above.
            var Ausleihern = Directory.EnumerateFiles(PathZeitraum, txt_Dtb_Mandat2_csv, System.IO.SearchOption.AllDirectories).ToList();
            if (Ausleihern.Count > 0)
            {
                //Mandanten Daten
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, Ausleihern);
            }
            MandantenstammListe.Add(mandantenstamm);
            return MandantenstammListe;

        }

        /// <summary>
        /// Collects the export files by exact lower-case file name. When several folders hold the
        /// same name, the last one enumerated wins. The address list is always read, because both
        /// person imports look up contacts in it.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;

            //Adressen
            List<string> Ansprechpartner_liste = new List<string>();

            string Debitoren_Pfad = string.Empty;
            string Kreditoren_Pfad = string.Empty;
            string Sachkonten_Pfad = string.Empty;
            string Buchungen_Pfad = string.Empty;


            // The skip list is rebuilt from the person files' consolidation accounts. Clearing it
            // here keeps entries from an earlier run, and the person imports must run before the
            // postings so that those postings are skipped.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            //Alle Import Dateien einlesen und ablegen
            foreach (string importDatei in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(importDatei);
                string FileName = fi.Name.ToLower();
          
                switch (FileName)
                {
                    case txt_Sachkonten:
                        if (faktoren.Chk_Sachkonten)
                            Sachkonten_Pfad = fi.FullName;
                        break;

                    case txt_Adressen:
                        Ansprechpartner_liste = File.ReadAllLines(fi.FullName, encoding).ToList();
                        break;

                    case txt_Debitoren:
                        if (faktoren.Chk_Debitoren)
                            Debitoren_Pfad = fi.FullName;
                        break;

                    case txt_Kreditoren:
                        if (faktoren.Chk_Kreditoren)
                            Kreditoren_Pfad = fi.FullName;
                        break;

                    case txt_Buchungen:
                        if (faktoren.Chk_Buchungen)
                            Buchungen_Pfad = fi.FullName;
                        break;

                    default:
                        break;
                }
            }
        
            // The order matters. The general ledger comes first, then customers and suppliers,
            // which fill dictSkipkonten, and the postings last, which read it.
            if (!string.IsNullOrEmpty(Sachkonten_Pfad))
                StammSachkonten(Sachkonten_Pfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(Debitoren_Pfad))
                StammDebitoren(Debitoren_Pfad, Ansprechpartner_liste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(Kreditoren_Pfad))
                StammKreditoren(Kreditoren_Pfad, Ansprechpartner_liste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(Buchungen_Pfad))
                Buchungen(Buchungen_Pfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Converts every general ledger row (column 1 account, column 3 name) into a master
        /// record. A converted number of the form "main.sub" produces an additional sub-account
        /// under the main account.
        /// </summary>
        private void StammSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Saldenliste Sachkonto
            List<string[]> TxtListe = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Durchlauf = 0;
            foreach (string[] column in TxtListe.Skip(1))
            {
                Durchlauf++;
                Sachkonto PB_Sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    PB_Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    PB_Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    PB_Sachkonto.TypKonto = "S";
                    PB_Sachkonto.AltKonto = column[1].Replace("\"", string.Empty);
                    double cmp;
                    // Leading zeros are dropped before conversion, so "0480" is looked up as
                    // "480".
                    if (double.TryParse(PB_Sachkonto.AltKonto, out cmp))
                        PB_Sachkonto.AltKonto = cmp.ToString();

                    PB_Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(PB_Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double cmp2;
                    // A non-numeric converted account means the mapping failed. Without an active
                    // chart-of-accounts change, the row is listed for the user. With one, it is
                    // dropped silently.
                    if (!double.TryParse(PB_Sachkonto.KONTO, out cmp2))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            PB_Sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(PB_Sachkonto);
                            continue;
                        }
                        else
                            if (faktoren.KrWechselAktiv)
                            continue;
                    }

                    PB_Sachkonto.KURZBEZ = column[3].Replace("\"", string.Empty);
                    PB_Sachkonto.BEZEICHNUNG = column[3].Replace("\"", string.Empty);

                    //Unterkonto
                    string[] Sachkonto_teilen = PB_Sachkonto.KONTO.Split('.');
                    // For example, "1200.5" becomes main account 1200 with sub-account 5. The main
                    // record then gets empty names, and the name moves to the sub-account.
                    if (Sachkonto_teilen.Length > 1)
                    {
                        //Sachkonto und Hauptkonto neu übergeben
                        PB_Sachkonto.KONTO = Sachkonto_teilen[0];

                        //Neu mit Unterkonto zum Hauptkonto
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Sachkonto_teilen[1], PB_Sachkonto.BEZEICHNUNG, Sachkonto_teilen[0]);
                        PB_Sachkonto.KURZBEZ = "";
                        PB_Sachkonto.BEZEICHNUNG = "";
                    }

                    //prüft auf Länge der Sachkonten, prüft welche Kontenart(SKR) angewählt ist und erweitert dementsprechend
                    double Km;
                    if (double.TryParse(PB_Sachkonto.KONTO, out Km))
                        PB_Sachkonto.Sachkonto_Nummern_Erweitern(PB_Sachkonto, faktoren);

                    //Hinzufügen zur Liste für die Stammdaten-Import-Datei
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(PB_Sachkonto);

                    if (unterkonto.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                }
                catch (Exception ezi)
                {
                    // ErrorResult decides per row. "OK" skips the faulty row; anything else aborts
                    // the rest of the file without sorting the lists.
                    if (PB_Sachkonto.ErrorResult(ezi, Durchlauf).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            TxtListe.Clear();

            // Distinct only removes entries that compare equal as Sachkonto objects.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Sorting with Convert.ToInt64 throws if any remaining account number is not numeric.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Imports customers: column 0 is the account, column 3 the contact number in the address
        /// file, and column 11 the consolidation account.
        /// </summary>
        private void StammDebitoren(string path, List<string> ListeAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Debitoren
            //TxtListeDebitoren
            List<string[]> TxtListe = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Durchlauf = 0;
            foreach (string[] column in TxtListe.Skip(1))
            {
                Durchlauf++;
                Personenkonto PB_Debitoren = new Personenkonto();
                try
                {
                    PB_Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    PB_Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    PB_Debitoren.TypKonto = "D";
                    string ansprachpartnerNummer = column[3].Replace("\"", string.Empty);
                    PB_Debitoren.AltKonto = column[0].Replace("\"", string.Empty);
                    double cmp;
                    if (double.TryParse(PB_Debitoren.AltKonto, out cmp))
                        PB_Debitoren.AltKonto = cmp.ToString();

                    PB_Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(PB_Debitoren.AltKonto, faktoren.KrWechselAktiv);

                    double cmp2;
                    if (!double.TryParse(PB_Debitoren.KONTO, out cmp2))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            PB_Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PB_Debitoren);
                            continue;
                        }
                        else
                            if (faktoren.KrWechselAktiv)
                            continue;
                    }

                    // A factor of 1 or less leaves the number unchanged. For example, 10001 with a
                    // factor of 10 becomes 100010.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        //Multiplkator
                        PB_Debitoren.KONTO = Convert.ToString(Convert.ToInt64(PB_Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // After the factor is applied, the account must lie within the customer range
                    // of the target chart. Out-of-range rows are listed on OK; otherwise the whole
                    // import stops.
                    if (Convert.ToInt64(PB_Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(PB_Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (PB_Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PB_Debitoren);
                            continue;
                        }
                        else
                            return;
                    }
                    //Ende Multiplikator
                    //Adressdaten zum Ansprechpartner übernehmen
                    int i = 1;
                    // Linear search from row 1, skipping the address header. The first matching
                    // contact wins. If a row has too few columns, the exception is swallowed and
                    // the search goes on to later rows, which may leave some fields already
                    // filled.
                    while (i < ListeAdressen.Count)
                    {
                        if (ansprachpartnerNummer == ListeAdressen[i].Split('\t').ElementAt(0).Replace("\"", string.Empty))
                        {
                            try
                            {
                                PB_Debitoren.KURZBEZ = ListeAdressen[i].Split('\t').ElementAt(2).Replace("\"", string.Empty);
                                PB_Debitoren.BEZEICHNUNG = ListeAdressen[i].Split('\t').ElementAt(3).Replace("\"", string.Empty);
                                PB_Debitoren.BEZEICHNUNG2 = ListeAdressen[i].Split('\t').ElementAt(4).Replace("\"", string.Empty);
                                PB_Debitoren.BEZEICHNUNG3 = ListeAdressen[i].Split('\t').ElementAt(5).Replace("\"", string.Empty);
                                PB_Debitoren.STRASSE = ListeAdressen[i].Split('\t').ElementAt(6).Replace("\"", string.Empty);
                                PB_Debitoren.PLZ = ListeAdressen[i].Split('\t').ElementAt(7).Replace("\"", string.Empty);
                                PB_Debitoren.ORT = ListeAdressen[i].Split('\t').ElementAt(8).Replace("\"", string.Empty);
                                PB_Debitoren.PLZPOSTFACH = ListeAdressen[i].Split('\t').ElementAt(9).Replace("\"", string.Empty);
                                PB_Debitoren.TELEFON1 = ListeAdressen[i].Split('\t').ElementAt(11).Replace("\"", string.Empty);
                                PB_Debitoren.TELEFAX = ListeAdressen[i].Split('\t').ElementAt(12).Replace("\"", string.Empty);
                                PB_Debitoren.MOBIL = ListeAdressen[i].Split('\t').ElementAt(13).Replace("\"", string.Empty);
                                PB_Debitoren.EMAIL = ListeAdressen[i].Split('\t').ElementAt(14).Replace("\"", string.Empty);
                                PB_Debitoren.USTID = ListeAdressen[i].Split('\t').ElementAt(16).Replace("\"", string.Empty);
                                PB_Debitoren.KUNDENNUMMER = ListeAdressen[i].Split('\t').ElementAt(17).Replace("\"", string.Empty);
                                PB_Debitoren.WEBADRESSE = ListeAdressen[i].Split('\t').ElementAt(18).Replace("\"", string.Empty);
                                break;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        i++;

                    }

                    PB_Debitoren.VERDICHTKONTO = column[11].Replace("\"", "");
                    //____________________________________________
                    //Verdichtungskonto
                    double vk;
                    string skipKey = double.TryParse(PB_Debitoren.VERDICHTKONTO, out vk) ? vk.ToString() : PB_Debitoren.VERDICHTKONTO;
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(skipKey))
                        kontenrahmen_Alt.dictSkipkonten.Add(skipKey, 0);

                    PB_Debitoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(PB_Debitoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    // Only the main account of a "main.sub" result is kept as the consolidation
                    // account.
                    string[] Verdichtung_teilen = PB_Debitoren.VERDICHTKONTO.Split('.');
                    if (Verdichtung_teilen.Length > 1)
                        PB_Debitoren.VERDICHTKONTO = Verdichtung_teilen[0];


                    if (!string.IsNullOrEmpty(PB_Debitoren.VERDICHTKONTO))
                        PB_Debitoren.VerdichtungskontoErweitern(Convert.ToInt64(PB_Debitoren.VERDICHTKONTO), faktoren);

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(PB_Debitoren);
                }
                catch (Exception ezi)
                {
                    if (PB_Debitoren.ErrorResult(ezi, Durchlauf).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            TxtListe.Clear();

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Imports suppliers in the same way as customers, except the consolidation account is read
        /// from column 10.
        /// </summary>
        private void StammKreditoren(string path, List<string> ListeAdressen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Kreditoren
            List<string[]> TxtListe = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            int Durchlauf = 0;
            foreach (string[] column in TxtListe.Skip(1))
            {
                Durchlauf++;
                Personenkonto PB_Kreditoren = new Personenkonto();
                try
                {
                    PB_Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    PB_Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
                    PB_Kreditoren.TypKonto = "K";

                    string ansprachpartnerNummer = column[3].Replace("\"", string.Empty);
                    PB_Kreditoren.AltKonto = column[0].Replace("\"", string.Empty);

                    double cmp;
                    if (double.TryParse(PB_Kreditoren.AltKonto, out cmp))
                        PB_Kreditoren.AltKonto = cmp.ToString();

                    PB_Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(PB_Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    double cmp2;
                    if (!double.TryParse(PB_Kreditoren.KONTO, out cmp2))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            PB_Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PB_Kreditoren);
                            continue;
                        }
                        else
                            if (faktoren.KrWechselAktiv)
                            continue;
                    }


                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        //Multiplkator
                        PB_Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(PB_Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The supplier range of the target chart applies here.
                    if (Convert.ToInt64(PB_Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(PB_Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (PB_Kreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(PB_Kreditoren);
                            continue;
                        }
                        else
                            return;
                    }

                    //Adressdaten zum Ansprechpartner übernehmen
                    int i = 1;
                    while (i < ListeAdressen.Count)
                    {
                        if (ansprachpartnerNummer == ListeAdressen[i].Split('\t').ElementAt(0).Replace("\"", string.Empty))
                        {
                            try
                            {
                                PB_Kreditoren.KURZBEZ = ListeAdressen[i].Split('\t').ElementAt(2).Replace("\"", string.Empty);
                                PB_Kreditoren.BEZEICHNUNG = ListeAdressen[i].Split('\t').ElementAt(3).Replace("\"", string.Empty);
                                PB_Kreditoren.BEZEICHNUNG2 = ListeAdressen[i].Split('\t').ElementAt(4).Replace("\"", string.Empty);
                                PB_Kreditoren.BEZEICHNUNG3 = ListeAdressen[i].Split('\t').ElementAt(5).Replace("\"", string.Empty);
                                PB_Kreditoren.STRASSE = ListeAdressen[i].Split('\t').ElementAt(6).Replace("\"", string.Empty);
                                PB_Kreditoren.PLZ = ListeAdressen[i].Split('\t').ElementAt(7).Replace("\"", string.Empty);
                                PB_Kreditoren.ORT = ListeAdressen[i].Split('\t').ElementAt(8).Replace("\"", string.Empty);
                                PB_Kreditoren.PLZPOSTFACH = ListeAdressen[i].Split('\t').ElementAt(9).Replace("\"", string.Empty);
                                PB_Kreditoren.TELEFON1 = ListeAdressen[i].Split('\t').ElementAt(11).Replace("\"", string.Empty);
                                PB_Kreditoren.TELEFAX = ListeAdressen[i].Split('\t').ElementAt(12).Replace("\"", string.Empty);
                                PB_Kreditoren.MOBIL = ListeAdressen[i].Split('\t').ElementAt(13).Replace("\"", string.Empty);
                                PB_Kreditoren.EMAIL = ListeAdressen[i].Split('\t').ElementAt(14).Replace("\"", string.Empty);
                                PB_Kreditoren.USTID = ListeAdressen[i].Split('\t').ElementAt(16).Replace("\"", string.Empty);
                                PB_Kreditoren.KUNDENNUMMER = ListeAdressen[i].Split('\t').ElementAt(17).Replace("\"", string.Empty);
                                PB_Kreditoren.WEBADRESSE = ListeAdressen[i].Split('\t').ElementAt(18).Replace("\"", string.Empty);
                                break;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        i++;

                    }
                    PB_Kreditoren.VERDICHTKONTO = column[10].Replace("\"", "");

                    //____________________________________________
                    //Verdichtungskonto
                    double vk;
                    string skipKey = double.TryParse(PB_Kreditoren.VERDICHTKONTO, out vk) ? vk.ToString() : PB_Kreditoren.VERDICHTKONTO;
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(skipKey))
                        kontenrahmen_Alt.dictSkipkonten.Add(skipKey, 0);

                    PB_Kreditoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(PB_Kreditoren.VERDICHTKONTO, faktoren.KrWechselAktiv);
                    string[] Verdichtung_teilen = PB_Kreditoren.VERDICHTKONTO.Split('.');
                    if (Verdichtung_teilen.Length > 1)
                        PB_Kreditoren.VERDICHTKONTO = Verdichtung_teilen[0];


                    if (!string.IsNullOrEmpty(PB_Kreditoren.VERDICHTKONTO))
                        PB_Kreditoren.VerdichtungskontoErweitern(Convert.ToInt64(PB_Kreditoren.VERDICHTKONTO), faktoren);



                    thirdPartyProvidersImport.ListeStammKreditoren.Add(PB_Kreditoren);
                }
                catch (Exception ezi)
                {
                    if (PB_Kreditoren.ErrorResult(ezi, Durchlauf).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            TxtListe.Clear();


            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each journal row into a posting against the clearing account or a
        /// balance-carryforward account, and adds a separate tax line when a tax account is given.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Buchungsjournal
            List<string[]> TxtListeJournal = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            List<Buchung> Buchungsliste = new List<Buchung>();
            int Durchlauf = 0;
            foreach (string[] columnJ in TxtListeJournal.Skip(1))
            {
                Durchlauf++;
                Buchung Buchungssatz = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 2 is kept as the sort key.
                    Buchungssatz.SortNumber = columnJ[2].Replace("\"", "");

                    Buchungssatz.AltKonto = columnJ[8].Replace("\"", "");
                    double Nn;
                    if (double.TryParse(Buchungssatz.AltKonto, out Nn))
                        Buchungssatz.AltKonto = Nn.ToString();

                    bool skipKonto = false;
                    double Km;
                    // Numeric accounts are checked against the skip list without leading zeros,
                    // matching the keys recorded from the consolidation accounts.
                    if (double.TryParse(Buchungssatz.AltKonto, out Km))
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssatz.AltKonto).ToString());
                    else
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchungssatz.AltKonto);

                    if (skipKonto == true)
                        continue;

                    Buchungssatz.KONTO = Buchungssatz.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    // Ermitteln_Konto flags accounts it cannot map; these rows are listed for the
                    // user rather than imported.
                    if (Buchungssatz.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                        continue;
                    }

                    //BelegdatumsPruefung
                    Buchungssatz.BELEGDATUM = columnJ[5].Replace("\"", "");
                    Buchungssatz.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungssatz.BELEGDATUM), faktoren);

                    //kalendarischer Monat
                    Buchungssatz.WjMonat = Convert.ToInt32(columnJ[23].Replace("\"", string.Empty));
                    // A fiscal month of 0 is treated as the first month, so opening entries fall
                    // into month 1.
                    if (Buchungssatz.WjMonat == 0)
                        Buchungssatz.WjMonat = 1;

                    // Buchungssatz prüfen
                    Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();

                    // Jahr und Monat Kalendarisch
                    Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungssatz.WjMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month;


                    Buchungssatz.BELEGNR = columnJ[6].Replace("\"", "");
                    Buchungssatz.BUCHUNGSTEXT = columnJ[14].Replace("\"", "").Replace(";", "");

                    Buchungssatz.BetragVorzeichen = columnJ[19].Replace("\"", "");
                    Buchungssatz.BETRAG = Convert.ToDouble(columnJ[15].Replace("\"", ""));
                    // A sign flag of "0" makes the amount negative, and the tax amount below is
                    // flipped in the same way.
                    if (Buchungssatz.BetragVorzeichen == "0")
                        Buchungssatz.BETRAG = Buchungssatz.BETRAG * -1;

                    //wird aussortiert wenn Betrag = 0
                    if (Buchungssatz.BETRAG == 0)
                        continue;


                    //Mutliplikator kommt hier nicht vor
                    //************************
                    //Umsatzsteuerkonto
                    string[] teilen;
                    // The letter "S" is removed from the tax account field. An empty result means
                    // the row has no tax line.
                    Buchungssatz.BU_FREIESFELD11 = columnJ[10].Replace("\"", "").Replace("S", "");

                    if (Buchungssatz.BU_FREIESFELD11 != "")
                    {
                        Buchungssatz.BU_FREIESFELD11 = kontenrahmen_Alt.Konverter_Konto_Buchungen(Buchungssatz.BU_FREIESFELD11, faktoren.KrWechselAktiv);
                        // The split uses the converted tax account. A sub-account on it replaces
                        // the tax account with the sub-account's main account.
                        teilen = Buchungssatz.BU_FREIESFELD11.Split('.');
                        if (teilen.Length > 1)
                        {
                            unterkonto.UnterkontoBuchungErmitteln(teilen[0], teilen[1]);
                            Buchungssatz.BU_FREIESFELD11 = unterkonto.KONTO;
                        }
                    }

                    double MwstBettag;
                    // A missing or non-numeric tax amount leaves field 12 unset. The tax line
                    // below then converts that value to a double.
                    if (!string.IsNullOrEmpty(columnJ[17].Replace("\"", ""))
                        && double.TryParse(columnJ[17].Replace("\"", ""), out MwstBettag))
                    {
                        Buchungssatz.BU_FREIESFELD12 = MwstBettag.ToString();
                        if (Buchungssatz.BetragVorzeichen == "0")
                            Buchungssatz.BU_FREIESFELD12 = (MwstBettag * -1).ToString();
                    }


                    //Gegenkonto
                    //Saldenvorträge checken
                    if (Convert.ToInt64(Buchungssatz.AltKonto) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else
                        if (Convert.ToInt64(Buchungssatz.AltKonto) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else
                            if (Convert.ToInt64(Buchungssatz.AltKonto) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else
                        {
                        Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungssatz.BUCHUNGSSL = "4";
                    }

                    Buchungsliste.Add(Buchungssatz);

                    // The tax line is added right after its main posting, so the two stay next to
                    // each other in the list.
                    if (Buchungssatz.BU_FREIESFELD11 != "")
                        BuchungSteuerkonten(Buchungssatz, Buchungsliste, kontenrahmen_Alt, faktoren);
                }
                catch (Exception ezi)
                {
                    if (Buchungssatz.ErrorResult(ezi, Durchlauf).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            TxtListeJournal.Clear();

            // Postings are handed on all at once; rows after an aborting error never reach the
            // import.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(Buchungsliste, faktoren);
        }

        /// <summary>
        /// Builds a copy of the posting that books the tax amount to the tax account against the
        /// clearing account. AltKonto "0" marks it as carrying no original account.
        /// </summary>
        private void BuchungSteuerkonten(Buchung buchung, List<Buchung> buchungsliste, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            Buchung buchungssatz = new Buchung(buchung);

            buchungssatz.AltKonto = "0";
            // The tax account was already converted in Buchungen and is used as it is.
            buchungssatz.KONTO = buchungssatz.BU_FREIESFELD11;
            buchungssatz.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungssatz.KONTO), buchungssatz.AltKonto, faktoren);
            buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            buchungssatz.BETRAG = Convert.ToDouble(buchungssatz.BU_FREIESFELD12);
            buchungsliste.Add(buchungssatz);
        }
    }
}
