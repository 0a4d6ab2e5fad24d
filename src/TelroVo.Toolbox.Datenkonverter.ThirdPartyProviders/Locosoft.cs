/*
 * Adapts one car-dealer bookkeeping export to the converter's provider interface. The fixed
 * properties tell the form which import parts to offer and preselect, and CanConvert and
 * SetControls recognise the export. MandantenstammAusWirtschaftsjahr derives client data, fiscal
 * year, control accounts and account-number lengths from index.xml, d311.txt, d111.txt and
 * dtb_mandant2.csv. DatenEinlesen then picks the export files by name and runs the loaders, which
 * read tab-separated text with the shared encoding property. The loaders fill the lists of the
 * passed ThirdPartyProvidersImport, put rejected rows into its static hint lists, and rely on a
 * Faktoren that already holds the fiscal year, client number, account ranges and multipliers.
 * Bookings come either from the journal file or from the totals of the balance list.
 */
using System;
using System.Xml;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Apart from the two settable flags, cbx_Aufbereitung_Enabled and the encoding, the class
    /// keeps no state between calls. Each loader works only on its arguments and writes its results
    /// into the import object it is given.
    /// </summary>
    class Locosoft : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing mode reported to the caller; nothing in this class lets it vary.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        /// <summary>
        /// The chk_*_Enabled and chk_*_Checked pairs fix what the form offers and preselects. Fixed
        /// assets and open-item lists are neither offered nor checked, while ledger, customer and
        /// supplier accounts, bookings and balance lists are offered and checked.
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

        /// <summary>
        /// Client master data is checked but cannot be unticked, so it is always taken along.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        /// <summary>
        /// The only option flag with a setter; it starts enabled and callers may switch it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Fixed answers: no document processing, free fields are used and the standard skip list
        /// for accounts applies.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } } // wird für den Nutzer gesperrt (bleibt für uns aber aktiv)
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } } // wird für den Nutzer gesperrt
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } } // wird für den Nutzer gesperrt
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } } // wird für den Nutzer gesperrt
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } } // wird für den Nutzer gesperrt
        public int Praefix_Txt_Debitoren_Value { get { return 0; } } // Dürfen keine Voranstellungen für die Skr Konten vorgenommen werden (Debitoren)
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } } // Dürfen keine Voranstellungen für die Skr Konten vorgenommen werden (Kreditoren)
        /// <summary>
        /// The class does not override ToString, so this returns the namespace-qualified type name.
        /// The code below takes the part after the last dot, which gives the short class name
        /// "Locosoft".
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return ToString();
            }
        }

        /// <summary>
        /// Windows code page 1252 is used for every ReadAllLines and PrepareData call in this
        /// class. Changing it changes how non-ASCII characters, such as umlauts in names and
        /// addresses, are decoded in all of the export files.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Accepts a set of paths only if, among them, the three marker file names each appear at
        /// least once. Only the file name is compared, not the folder.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string SachkontenDatei = "d371.txt";                    //Sachkonten
            string PersonenkontenDatei = "d311.txt";                //Personenkonten und Adressdatei
            string IndexDatei = "index.xml";                        //GDPdU-Index

            bool sachkontenGefunden = false;
            bool personenkontenGefunden = false;
            bool indexGefunden = false;

            // Matching is case-insensitive containment, so a name such as "D311.TXT" or one with
            // extra text around the marker also counts. One file can set several flags.
            foreach (string vFilePath in FremdanbieterInfos)
            {
                var file = new FileInfo(vFilePath);

                if (file.Name.ToLower().Contains(SachkontenDatei))
                {
                    sachkontenGefunden = true;
                }

                if (file.Name.ToLower().Contains(PersonenkontenDatei))
                {
                    personenkontenGefunden = true;
                }

                if (file.Name.ToLower().Contains(IndexDatei))
                {
                    indexGefunden = true;
                }
            }
            // All three markers are required; an empty sequence leaves every flag false and
            // returns false.
            return sachkontenGefunden && personenkontenGefunden && indexGefunden;
        }

        /// <summary>
        /// Builds a new one-entry list on every call; SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            var embeddedProvider = new List<string>();
            embeddedProvider.Add("Loco-Soft");

            return embeddedProvider;
        }

        /// <summary>
        /// True only when ProviderName equals the single embedded name exactly, including case; any
        /// other name, or null, gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var Result = false;
            foreach (string Provider in EmbeddedProvider())
            {
                if (Provider == ProviderName)
                {
                    Result = true;
                    break;
                }
            }
            return Result;
        }

        /// <summary>
        /// Always returns a list with exactly one Mandantenstamm, and that entry's Result tells the
        /// caller whether detection worked. On early exits the client number is blanked. The steps
        /// run in this order: provider check, one-year check, index.xml for master data and fiscal
        /// year, d311.txt for control accounts, d111.txt for person-account lengths, and finally
        /// dtb_mandant2.csv.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var analyse = new Analyse();
            FileInfo dirName;
            List<Mandantenstamm> Mandantenstamm = new List<Mandantenstamm>();
            var vStList = new Mandantenstamm();

            // In manual mode FremdanbieterCheckManuell decides, through Result, whether the chosen
            // path holds this export. Any other mode assumes that it does.
            if (ErkennungArt == "manuell") analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, vStList); else { vStList.Result = true; }

            // When the check failed and ErrorResult yields "OK", the entry is returned at once.
            // Any other answer skips the else branch and falls through to the final steps, which
            // still add the entry with Result false.
            if (vStList.Result == false)
            {
                var _result = analyse.ErrorResult(ProviderName).ToString();
                if (_result == "OK")
                {
                    vStList.Mandantennummer = string.Empty;
                    Mandantenstamm.Add(vStList);

                    return Mandantenstamm;
                }
            }
            else
            {
                // In einem Pfad mehere Jahre.
                List<string> NewListe = new List<string>();
                // More than one index.xml anywhere below the path means several fiscal years lie
                // in one folder. The count and the short class name are passed to
                // Error_AnzahlJahre_Result, and the entry is returned with Result false.
                NewListe = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (NewListe.Count > 1)
                {
                    var _result = vStList.Error_AnzahlJahre_Result(NewListe.Count, NameDerKlasse.Split('.').Last()).ToString();
                    NewListe.Clear();
                    vStList.Mandantennummer = string.Empty;
                    vStList.Result = false;
                    Mandantenstamm.Add(vStList);

                    return Mandantenstamm;
                }

                // Finanzbuchhaltung
                System.Xml.XmlDocument doc;
                // The outer catch swallows errors from enumerating the folder, so detection goes
                // on with the text files. The inner catch shows a message for an index.xml that
                // fails to load or parse and moves on to the next file.
                try
                {
                    foreach (var vFileInfo in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        dirName = new FileInfo(vFileInfo);

                        // Orginal - Felder
                        List<string> ListeOriginal = new List<string>();

                        doc = new System.Xml.XmlDocument();
                        try
                        {
                            doc.Load(vFileInfo);

                            // The inner XML of each DataSupplier element is taken with every slash
                            // removed, which turns closing tags such as </Name> into <Name>.
                            // Splitting on the three tag names then puts the name at index 1, the
                            // location at index 3 and the comment at index 5. Slashes inside the
                            // values are removed as well.
                            XmlNodeList itemNodes = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                            for (int i = 0; i <= itemNodes.Count - 1; i++)
                            {
                                ListeOriginal.Add(itemNodes[i].InnerXml.Replace("/", ""));
                            }

                            // Every element writes into the same vStList fields, so when there are
                            // several DataSupplier elements the last one's values remain. A piece
                            // with fewer parts than expected throws, and the inner catch reports
                            // it as a faulty index.xml.
                            for (int i = 0; i <= ListeOriginal.Count - 1; i++)
                            {
                                string[] InnerXmlEinzelText;
                                var textSplit = new string[3];
                                textSplit[0] = "<Name>";
                                textSplit[1] = "<Location>";
                                textSplit[2] = "<Comment>";

                                InnerXmlEinzelText = ListeOriginal[i].Split(textSplit, System.StringSplitOptions.None);

                                vStList.Kurzbezeichnung = InnerXmlEinzelText[1];
                                vStList.Name1 = vStList.Kurzbezeichnung;

                                // Adresse
                                var adress = InnerXmlEinzelText[3].Split(',');
                                vStList.Strasse = adress[0];
                                string[] ort = adress[1].TrimStart().Split(' ');
                                vStList.Plz = ort[0];
                                vStList.Ort = ort[1];

                                // Wirschaftsjahr
                                //03.2019 - 02.2020
                                string[] wj = InnerXmlEinzelText[5].Split(' ');

                                string[] wjStart = wj[1].Split('.');
                                vStList.WjBeginnTag = "01";
                                vStList.WjBeginnMonat = wjStart[0];
                                vStList.WjBeginnJahr = "20" + wjStart[1];
                                vStList.Jahr = vStList.WjBeginnJahr;

                                vStList.WjBeginn = vStList.WjBeginnTag + "." + vStList.WjBeginnMonat + "." + vStList.WjBeginnJahr;

                                string[] wjEnde = wj[3].Split('.');
                                vStList.WjEndeMonat = wjEnde[0];
                                vStList.WjEndeJahr = "20" + wjEnde[1];
                                // The end day is the last day of the end month, taken from
                                // DaysInMonth, so leap years come out right: 02.20 gives 29 and a
                                // WjEnde of "29.02.2020". A non-numeric month or year throws into
                                // the inner catch.
                                vStList.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(vStList.WjEndeJahr), Convert.ToInt32(vStList.WjEndeMonat)).ToString();

                                vStList.WjEnde = vStList.WjEndeTag + "." + vStList.WjEndeMonat + "." + vStList.WjEndeJahr;

                                // The folder that holds index.xml is stored as the path of the
                                // original ledger data, and the provider gets the short class
                                // name.
                                vStList.PathOriginalFibu = dirName.DirectoryName;
                                vStList.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Fehlerhafte index.xml", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception )
                { }

                var ListeEbu = new List<string>();
                var ListeTwoDimension = new List<string>();
                // D311

                try
                {
                    // Only the first d311.txt found is used. Column 1 holds the account name and
                    // column 0 the account number. Each of the seven scans walks the rows top-down
                    // and takes the first row whose name, without quotes and in lower case, starts
                    // with the given prefix. Leading zeros are dropped through Int64, so "0001200"
                    // becomes "1200". A role with no matching row stays empty.
                    ListeEbu = Directory.EnumerateFiles(PathZeitraum, "d311.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    if (ListeEbu.Count > 0)
                    {
                        int SkrSpalte = 1;
                        int KontenKreis = 0;
                        string BankSkr = string.Empty;
                        string DebitorenSkr = string.Empty;
                        string EbVortragSkr = string.Empty;
                        string KassenSkr = string.Empty;
                        string EdvSkr = string.Empty;
                        string BuchungMonatSkr = string.Empty;
                        string KreditorenSkr = string.Empty;
                        ListeTwoDimension = File.ReadAllLines(ListeEbu[0], encoding).ToList();
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            // A row without a tab, or a matched number that is not numeric,
                            // throws. The catch further down then skips all remaining scans and
                            // the d111.txt step, and SkrParameter is not called.
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                BankSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                BankSkr = Convert.ToString(Convert.ToInt64(BankSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                DebitorenSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                DebitorenSkr = Convert.ToString(Convert.ToInt64(DebitorenSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                EbVortragSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                EbVortragSkr = Convert.ToString(Convert.ToInt64(EbVortragSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                KassenSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                KassenSkr = Convert.ToString(Convert.ToInt64(KassenSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EdvSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                EdvSkr = Convert.ToString(Convert.ToInt64(EdvSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                BuchungMonatSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                BuchungMonatSkr = Convert.ToString(Convert.ToInt64(BuchungMonatSkr));
                                break;
                            }
                        }
                        for (int i = 0; i < ListeTwoDimension.Count; i++)
                        {
                            if (ListeTwoDimension[i].Split('\t').ElementAt(SkrSpalte).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                KreditorenSkr = ListeTwoDimension[i].Split('\t').ElementAt(KontenKreis).Replace("\"", string.Empty);
                                KreditorenSkr = Convert.ToString(Convert.ToInt64(KreditorenSkr));
                                break;
                            }
                        }

                        // Called with whatever was found, including empty strings for roles that
                        // had no match. The arguments must stay in this order, because every value
                        // is a plain string.
                        vStList.SkrParameter(vStList, BankSkr, DebitorenSkr, EbVortragSkr, KassenSkr, EdvSkr, BuchungMonatSkr, KreditorenSkr);
                    }

                    // For each d111.txt row the account number from column 0 is unquoted and, if
                    // numeric, passed through double to drop leading zeros before its length is
                    // recorded. For example, "0070001" gives length 5. Rows typed "k" in column 1
                    // (any case) go to ListeD111LaengeKredi, all others to ListeD111LaengeDebit,
                    // and every row also goes to the combined list. Only the first file found is
                    // read.
                    var ListeD111 = new List<string>();
                    var ListeD111Txt = new List<string>();
                    var ListeD111LaengeAlle = new List<int>();
                    var ListeD111LaengeKredi = new List<int>();
                    var ListeD111LaengeDebit = new List<int>();

                    // D111
                    ListeD111 = Directory.EnumerateFiles(PathZeitraum, "d111.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    if (ListeD111.Count > 0)
                    {
                        ListeD111Txt = File.ReadAllLines(ListeD111[0], encoding).ToList();
                        for (int i = 0; i < ListeD111Txt.Count; i++)
                        {
                            string vKto = ListeD111Txt[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);


                            if (double.TryParse(vKto, out double pVKto))
                            {
                                vKto = pVKto.ToString();
                            }

                            if (ListeD111Txt[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("k"))
                            {
                                ListeD111LaengeKredi.Add(vKto.Length);
                            }
                            else
                            {
                                ListeD111LaengeDebit.Add(vKto.Length);
                            }
                            ListeD111LaengeAlle.Add(vKto.Length);
                        }
                    }

                    // Runs even when no d111.txt exists, in which case all three lists are empty.
                    // If Personen_Laengen clears Result, the entry is returned at once with a
                    // blank client number.
                    vStList.Personen_Laengen(vStList, ListeD111LaengeKredi, ListeD111LaengeDebit, ListeD111LaengeAlle);
                    if (!vStList.Result)
                    {
                        vStList.Mandantennummer = string.Empty;
                        Mandantenstamm.Add(vStList);

                        return Mandantenstamm;
                    }

                    // Einmal Feld kurz / Einmal Feld lang oder beides
                    if (string.IsNullOrEmpty(vStList.LaengePersonenkonten) == false)
                    {
                        vStList.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    ListeD111.Clear();
                    ListeD111Txt.Clear();
                    ListeD111LaengeAlle.Clear();

                    ListeEbu.Clear();
                    ListeTwoDimension.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Fehlerhafte Kontendatei", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }

            // Im OPListe werden keine Sachkonten übergeben. Deshalb steht die erststellung der Länge Personenkonten hier erst einmal vor
            // der Saldenliste (Erstellung Längen Personenkomten)
            if (string.IsNullOrEmpty(vStList.LaengeSachkonten) == false)
            {
                vStList.Art_Laenge_Sachkonten = "ermittelt";
            }
            // Einmal Feld kurz / Einmal Feld lang oder beides
            if (string.IsNullOrEmpty(vStList.LaengePersonenkonten) == false)
            {
                vStList.Art_Laenge_Personenkonten = "ermittelt";
            }

            // Mandantenstamm (Wirtschftsjahr)
            // dtb_mandant2.csv (GlobCust.csv)
            List<string> ListeMandant = new List<string>();
            // Every dtb_mandant2.csv found below the path is handed over.
            // MandantenstammGespeichert runs after all the derivations above, on the same vStList.
            ListeMandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (ListeMandant.Count > 0)
            {
                // Spalten: Beraternummer 7001	Mandantenummer 9999
                // Vorhanden: Nummer, Kurzbezeichnung, Strasse, PLZ, Ort, WjBeginn, WjEnde
                vStList.MandantenstammGespeichert(vStList, ListeMandant);
            }

            // Reached in the normal case and also after a failed provider check whose ErrorResult
            // was not "OK".
            Mandantenstamm.Add(vStList);

            return Mandantenstamm;
        }

        /// <summary>
        /// Loads the parts selected in faktoren from the import folder. The order of calls is:
        /// ledger accounts, person accounts, bookings from one of two sources, then balances.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string Pfad_Sachkonten = String.Empty;
            string Pfad_Personenkonten = String.Empty;
            string Pfad_Kontenblatt = String.Empty;
            string Pfad_Saldenliste = String.Empty;

            // All *.txt files below Path_Import are scanned recursively and assigned by their
            // lower-case name. A file is kept only when its part is checked in faktoren, and when
            // several files share a name the last one enumerated wins. The balance list is any
            // name that contains "sachkontenwerte".
            foreach (var vFileInfo in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                var fileInfo = new FileInfo(vFileInfo);

                string DateiName = fileInfo.Name.ToLower();
                if (DateiName.Equals("d311.txt"))
                {
                    // sachkonten
                    if (faktoren.Chk_Sachkonten) Pfad_Sachkonten = fileInfo.FullName;
                }
                else if (DateiName.Equals("d111.txt"))
                {
                    // Personenkonten
                    if ((faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)) Pfad_Personenkonten = fileInfo.FullName;
                }
                else if (DateiName.Equals("d371.txt"))
                {
                    // Kontenblatt
                    if (faktoren.Chk_Buchungen) Pfad_Kontenblatt = fileInfo.FullName;
                }
                else if (DateiName.ToLower().Contains("sachkontenwerte"))
                {
                    // Saldenliste
                    if (faktoren.Chk_Saldenlisten) Pfad_Saldenliste = fileInfo.FullName;
                }
            }

            // Sachkonten
            if (string.IsNullOrEmpty(Pfad_Sachkonten) == false)
            {
                Sachkonten(Pfad_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Debitoren / Kreditioren
            if (string.IsNullOrEmpty(Pfad_Personenkonten) == false)
            {
                Personenkonten(Pfad_Personenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Buchungen auf Monatsersten
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Kontenblatt
                if (string.IsNullOrEmpty(Pfad_Kontenblatt) == false)
                {
                    Kontenblatt(Pfad_Kontenblatt, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1 && string.IsNullOrEmpty(Pfad_Saldenliste) == false)
            {
                Buchungen_Saldenliste(Pfad_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Saldenliste
            if (string.IsNullOrEmpty(Pfad_Saldenliste) == false)
            {
                Saldenliste(Pfad_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are split on tabs: column 0 is the old account and column 1 the name, which
            // becomes both the short and the long description. Each row yields one ledger account
            // and, when the converted number has a dot, also one sub-account.
            var SachkontenData = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            int i = 0;
            foreach (var zeile in SachkontenData)
            {
                i++;
                var SachkontoListe = new Sachkonto();
                var UnterkontoListe = new Unterkonto();
                try
                {
                    SachkontoListe.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    SachkontoListe.MANDANT = faktoren.Mandant_Nummer_Neu;
                    SachkontoListe.AltKonto = zeile[0].Replace("\"", "");
                    // Parsing through double and back drops leading zeros, so "00001200" becomes
                    // "1200"; non-numeric values stay unchanged for the converter.
                    if (double.TryParse(SachkontoListe.AltKonto, out double pAltkonto))
                    {
                        SachkontoListe.AltKonto = pAltkonto.ToString();
                    }

                    SachkontoListe.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(SachkontoListe.AltKonto, faktoren.KrWechselAktiv);

                    // When the converted number is not numeric, it is rejected into the static
                    // hint list if there is no chart-of-accounts switch. With a switch the row is
                    // dropped without a note.
                    if (double.TryParse(SachkontoListe.KONTO, out double sKonto) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            // Kein Kontenrahmenwechsel - Pflichtfelder gefüllt
                            SachkontoListe.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(SachkontoListe);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    SachkontoListe.KURZBEZ = zeile[1].Replace("\"", "");
                    SachkontoListe.BEZEICHNUNG = zeile[1].Replace("\"", "");
                    SachkontoListe.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(SachkontoListe.AltKonto, faktoren.KrWechselAktiv);
                    // A dot in the converted number splits it: the part before the dot becomes the
                    // account. The part after the dot, together with the name, goes to
                    // UnterkontoSachkontoErmitteln, and the ledger account's names are then
                    // blanked so that the name stays with the sub-account.
                    var KtoSchlitt = SachkontoListe.KONTO.Split('.');
                    if (KtoSchlitt.Length > 1)
                    {
                        SachkontoListe.KONTO = KtoSchlitt[0];
                        UnterkontoListe.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KtoSchlitt[1], SachkontoListe.BEZEICHNUNG, KtoSchlitt[0]);
                        SachkontoListe.KURZBEZ = "";
                        SachkontoListe.BEZEICHNUNG = "";
                    }

                    // Ausnahme für Nummernverlängerung
                    if (double.TryParse(SachkontoListe.KONTO, out double pKonto))
                    {
                        SachkontoListe.Sachkonto_Nummern_Erweitern(SachkontoListe, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(SachkontoListe);
                    // A new Unterkonto is created for every row, and it is kept only when
                    // UnterkontoSachkontoErmitteln marked it with record type "UK".
                    if (UnterkontoListe.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(UnterkontoListe);
                    }
                }
                catch (Exception ex)
                {
                    var result_Ex = SachkontoListe.ErrorResult(ex, i).ToString();
                    if (result_Ex == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            SachkontenData.Clear();
            // Sortierung und danach die doppelten Zeilen löschen
            try
            {
                // The lists are sorted numerically by KONTO, across all entries in them, including
                // any added before this call. A non-numeric KONTO throws and the catch swallows
                // it, which leaves the list unsorted; if only the sub-account sort fails, the
                // ledger accounts are already sorted.
                var vListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = vListeStammSachkonten.ToList();
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
                var vListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonten => Convert.ToInt64(StammUnterkonten.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = vListeStammUnterkonten.ToList();
            }
            catch (Exception )
            { }
        }

        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are split on tabs: column 0 is the account, 1 the type code, 3 the name, 4 the
            // country, 5 the postcode, 6 the town, 7 the street and 8 the VAT id.
            var vListeD111NameAdresse = Faktoren.PrepareData(path, new[] { "\t" }, encoding);

            // Die Datei ist vorsortiert. Debitoren_Kreditoren muss geändert werden.
            int k = 0;
            foreach (var zeile in vListeD111NameAdresse)
            {
                k++;
                var StammdatenPersonenkonto = new Personenkonto();
                try
                {
                    StammdatenPersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    StammdatenPersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    StammdatenPersonenkonto.AltKonto = zeile[0].Replace("\"", "");
                    // Leading zeros are dropped the same way as for ledger accounts before the
                    // person-account conversion.
                    if (double.TryParse(StammdatenPersonenkonto.AltKonto, out double pAltKonto))
                    {
                        StammdatenPersonenkonto.AltKonto = pAltKonto.ToString();
                    }

                    StammdatenPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammdatenPersonenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (double.TryParse(StammdatenPersonenkonto.KONTO, out double vPerKonto) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            // Kein Kontenrahmenwechsel - Pflichtfelder gefüllt
                            StammdatenPersonenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammdatenPersonenkonto);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }
                    // Multiplikation bei Personenkonten
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        StammdatenPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(StammdatenPersonenkonto.KONTO) * (faktoren.Multiplikator_Personenkonten));
                    }
                    // After scaling, the number must lie between the start of the customer range
                    // and the end of the supplier range. Outside that range, an OK from
                    // Error_Multiplizieren_Vor_Deb_Kred records the row in the hint list and skips
                    // it; any other answer ends the load without sorting.
                    if (Convert.ToInt64(StammdatenPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(StammdatenPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (StammdatenPersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammdatenPersonenkonto);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    //11	Soll	Debitoren (SKR 03) / Kreditoren (SKR 04)
                    //12	Haben	Debitoren (SKR 03) / Kreditoren (SKR 04)
                    StammdatenPersonenkonto.TypKonto = zeile[1].Replace("\"", "");
                    // The order of these two replacements matters: "K" becomes "D" first and then
                    // "L" becomes "K". In the reverse order an "L" would end up as "D". Any other
                    // code passes through unchanged and lands with the suppliers below.
                    StammdatenPersonenkonto.TypKonto = StammdatenPersonenkonto.TypKonto.Replace("K", "D");
                    StammdatenPersonenkonto.TypKonto = StammdatenPersonenkonto.TypKonto.Replace("L", "K");
                    StammdatenPersonenkonto.BEZEICHNUNG = zeile[3].Replace("\"", "");
                    StammdatenPersonenkonto.KURZBEZ = zeile[3].Replace("\"", "");

                    // Die Ermittlung des Landes ist wie im Kontenrahmen nicht einfach. Hier im Form von roher Gewalt.
                    StammdatenPersonenkonto.LAND = zeile[4].Replace("\"", "");
                    // Only two-letter values count as country codes: "DE" becomes "D" in LAND
                    // while LandIsoCode keeps "DE", and other two-letter codes stay the same in
                    // both fields. Longer values fill only LAND and leave the ISO code unset.
                    if (zeile[4].Replace("\"", "").Length == 2)
                    {
                        StammdatenPersonenkonto.LAND = StammdatenPersonenkonto.LAND.Replace("DE", "D");
                        StammdatenPersonenkonto.LandIsoCode = zeile[4].Replace("\"", "");
                    }

                    StammdatenPersonenkonto.PLZ = zeile[5].Replace("\"", "");
                    StammdatenPersonenkonto.ORT = zeile[6].Replace("\"", "");
                    StammdatenPersonenkonto.STRASSE = zeile[7].Replace("\"", "");
                    StammdatenPersonenkonto.USTID = zeile[8].Replace("\"", "");

                    // Only type "D" goes to the customers; every other type, including empty or
                    // unknown codes, goes to the suppliers.
                    if (StammdatenPersonenkonto.TypKonto == "D")
                    {
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(StammdatenPersonenkonto);
                    }
                    else
                    {
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(StammdatenPersonenkonto);
                    }
                }
                catch (Exception ex)
                {
                    var result_Ex = StammdatenPersonenkonto.ErrorResult(ex, k).ToString();
                    if (result_Ex == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            vListeD111NameAdresse.Clear();
            try
            {
                // Both lists are sorted numerically by KONTO; a non-numeric number leaves the rest
                // unsorted because the catch swallows the error.
                var vListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = vListeStammDebitoren.ToList();
                var vListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = vListeStammKreditoren.ToList();
            }
            catch (Exception )
            { }
        }

        private void Kontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each tab-separated row is one booking line. Columns 1 and 2 hold the document
            // numbers, 3 and 4 the account, 8 the date, 9 the amount, 10 debit or credit, 13 and
            // 14 the contra account, 18 the booking number, 28 the text, 30 the VAT id and 33 a
            // free field.
            var ListeD371Buchungen = Faktoren.PrepareData(path, new[] { "\t" }, encoding);

            // Auswertung der Buchungen mit Auflösung nach Monat
            // Die erste Zeile 140840101	140840101	Originalbelegnummer Belegnummer mit Buchungsnummer.
            int i = 0;

            foreach (var zeile in ListeD371Buchungen)
            {
                i++;
                var Buchungsliste = new Buchung();
                var Unterkontoliste = new Unterkonto();
                try
                {
                    Buchungsliste.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // zwei Belegnummern müssen gebildet werden Bestimmung einer Reihenfolge innerhalb des Kontouchblattes"
                    // Gebe alle Buchungen und gebe für jeden Tag die Buchungen a-z
                    Buchungsliste.BELEGNR = zeile[1].Replace("\"", "");
                    Buchungsliste.SortNumber = Buchungsliste.BELEGNR + "_" + zeile[2].Replace("\"", "");
                    if (faktoren.ZalvoVo.ToLower() == "addison") { Buchungsliste.BELEGNR2 = Buchungsliste.SortNumber; }
                    Buchungsliste.Buchungssatznummer = zeile[18].Replace("\"", "");
                    string AltKonto1 = zeile[3].Replace("\"", "");
                    string AltKonto2 = zeile[4].Replace("\"", "");
                    // Column 3 is preferred; column 4 is used only when column 3 is empty. The
                    // contra account below follows the same rule with columns 13 and 14.
                    if (string.IsNullOrEmpty(AltKonto1))
                    {
                        Buchungsliste.AltKonto = AltKonto2;
                    }
                    else
                    {
                        Buchungsliste.AltKonto = AltKonto1;
                    }

                    if (double.TryParse(Buchungsliste.AltKonto, out double pAltKonto))
                    {
                        Buchungsliste.AltKonto = pAltKonto.ToString();
                    }

                    bool boolIgnore = false;
                    // Numeric accounts are checked against the skip list in their Int64 form,
                    // without leading zeros or a decimal part; other values are checked as they
                    // are. A listed account drops the row without a note.
                    if (double.TryParse(Buchungsliste.AltKonto, out double pPAltKonto))
                    {
                        boolIgnore = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungsliste.AltKonto).ToString());
                    }
                    else
                    {
                        boolIgnore = kontenrahmen_Alt.SkipKonto_Check(Buchungsliste.AltKonto);
                    }

                    if (boolIgnore == true)
                    {
                        continue;
                    }

                    // Ermitteln_Konto converts the old account and may mark the booking as
                    // rejected, in which case the row goes to the hint list.
                    Buchungsliste.KONTO = Buchungsliste.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkontoliste).ToString();
                    if (Buchungsliste.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungsliste);
                        continue;
                    }

                    //ÖKreis (Kost-1 / ZER-Kreis)
                    if (Convert.ToInt64(Buchungsliste.KONTO) >= 9100 & Convert.ToInt64(Buchungsliste.KONTO) <= 9199)
                    {
                        continue;
                    }

                    // Column 8 is read as yyyymmdd, so "20190315" becomes "15.03.2019". A shorter
                    // value throws and goes to the row error handling.
                    string vBelegDatJahr = zeile[8].Replace("\"", "").Substring(0, 4);
                    string vBelegDatMonat = zeile[8].Replace("\"", "").Substring(4, 2);
                    string vBelegDatTag = zeile[8].Replace("\"", "").Substring(6, 2);
                    Buchungsliste.BELEGDATUM = vBelegDatTag + "." + vBelegDatMonat + "." + vBelegDatJahr;
                    Buchungsliste.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungsliste.BELEGDATUM), faktoren);

                    // The calendar month of the document date selects the booking date through
                    // BuchungsMonat, and the calendar month and year are read back from that
                    // result.
                    Buchungsliste.WjMonat = Convert.ToInt32(vBelegDatMonat);
                    Buchungsliste.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungsliste.WjMonat)).ToShortDateString();
                    Buchungsliste.KaldenderJahrMonat = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungsliste.KaldenderJahrJahr = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Year.ToString();
                    string AltGegenkonto1 = zeile[13].Replace("\"", "");
                    string AltGegenkonto2 = zeile[14].Replace("\"", "");
                    if (string.IsNullOrEmpty(AltGegenkonto1))
                    {
                        Buchungsliste.AltGegenkonto = AltGegenkonto2;
                    }
                    else
                    {
                        Buchungsliste.AltGegenkonto = AltGegenkonto1;
                    }

                    // A booking without any contra account is set against the clearing account
                    // from faktoren.
                    if (string.IsNullOrEmpty(Buchungsliste.AltGegenkonto))
                    {
                        Buchungsliste.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Die GUIStandard Datei kennt kein Gegenkonto wenn es im SKR = 0 ist, deshalb muss es in das BU-Feld 1 transportiert werden.
                    Buchungsliste.BU_FREIESFELD1 = Buchungsliste.AltGegenkonto;

                    string VorzeichenBetrag = zeile[9].Replace("\"", "");

                    // The amount is stored in cents: the minus is removed, the value is divided by
                    // 100 and the sign is restored, so "-12345" becomes -123.45.
                    string zStr = zeile[9].Replace("\"", "");
                    zStr = zStr.Replace("-", "");
                    Buchungsliste.BETRAG = (Convert.ToDouble(zStr) / 100.00);

                    if (VorzeichenBetrag.Contains("-"))
                    {
                        Buchungsliste.BETRAG *= -1;
                    }

                    Buchungsliste.BetragVorzeichen = zeile[10].Replace("\"", "");
                    // "H" flips the sign once more and fills BetragHaben; any other value counts
                    // as debit. For example, "12345" with "H" gives -123.45.
                    if (Buchungsliste.BetragVorzeichen == "H")
                    {
                        Buchungsliste.BETRAG *= -1;
                        Buchungsliste.BetragHaben = Buchungsliste.BETRAG;
                    }
                    else
                    {
                        Buchungsliste.BetragSoll = Buchungsliste.BETRAG;
                    }

                    // Semicolons in the booking text are replaced by spaces.
                    Buchungsliste.BUCHUNGSTEXT = zeile[28].Replace("\"", "");
                    Buchungsliste.BUCHUNGSTEXT = Buchungsliste.BUCHUNGSTEXT.Replace(";", " ");
                    Buchungsliste.BUCH_USTID = zeile[30].Replace("\"", "");
                    Buchungsliste.BU_FREIESFELD2 = zeile[33].Replace("\"", "");

                    // The type is taken from the old account times the person-account multiplier,
                    // not from the converted KONTO. With multiplier 10, for example, 10001 is
                    // tested as 100010, first against the customer range and then against the
                    // supplier range; everything else is "S". A non-numeric old account throws
                    // here.
                    if (Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        Buchungsliste.TypKonto = "D";
                    }
                    else if (Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        Buchungsliste.TypKonto = "K";
                    }
                    else
                    {
                        Buchungsliste.TypKonto = "S";
                    }

                    // KontenblattGegenkonto sets GEGENKONTO from the numeric old contra account
                    // and the signed amount; a non-numeric contra throws into the row error
                    // handling.
                    Buchungsliste.KontenblattGegenkonto(Convert.ToInt64(Buchungsliste.AltGegenkonto), Buchungsliste.BETRAG, faktoren);
                    // Posting key "7" marks bookings that touch one of the three carry-forward
                    // accounts, on either side, and also copies the amount into
                    // BetragSaldovortrag; all other bookings get "4".
                    if (Convert.ToInt64(Buchungsliste.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchungsliste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Buchungsliste.BUCHUNGSSL = "7";
                        Buchungsliste.BetragSaldovortrag = Buchungsliste.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungsliste.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchungsliste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Buchungsliste.BUCHUNGSSL = "7";
                        Buchungsliste.BetragSaldovortrag = Buchungsliste.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungsliste.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchungsliste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Buchungsliste.BUCHUNGSSL = "7";
                        Buchungsliste.BetragSaldovortrag = Buchungsliste.BETRAG;
                    }
                    else { Buchungsliste.BUCHUNGSSL = "4"; }
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungsliste);
                }
                catch (Exception ex)
                {
                    var result_Ex = Buchungsliste.ErrorResult(ex, i).ToString();
                    if (result_Ex == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            ListeD371Buchungen.Clear();
        }

        // Buchungen mit Buchungssatz saldenliste
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Turns each balance-list row into up to three bookings for the converted account: the
            // opening balance against a carry-forward account, and the debit and credit annual
            // totals against the clearing account. For example, a row with -500, 1000 and 200 in
            // columns 4 to 6 yields bookings of 500, 1000 and -200; zero columns yield none.
            var listeD061EbSalden = Faktoren.PrepareData(path, new[] { "\t" }, encoding);

            int i = 0;

            foreach (var zeile in listeD061EbSalden)
            {
                i++;
                var SaldoListe = new Saldo();
                var Buchungsliste = new Buchung();
                var Unterkontoliste = new Unterkonto();
                int vKreis = 0;
                string AltKontoTemp = string.Empty;
                string KontoTemp = string.Empty;
                string KntoZusatzTemp = string.Empty;
                try
                {
                    // Rows with fewer than two columns, and rows whose first column contains "@",
                    // are skipped in the same way as in Saldenliste.
                    if (zeile.Length < 2)
                    {
                        continue;
                    }

                    if (zeile[0].Replace("\"", "").Contains("@"))
                    {
                        continue;
                    }

                    Buchungsliste.AltKonto = zeile[0].Replace("\"", "");
                    // An empty account is replaced by the clearing account; a numeric one has its
                    // leading zeros dropped.
                    if (Buchungsliste.AltKonto == string.Empty)
                    {
                        Buchungsliste.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    else
                    {
                        if (double.TryParse(Buchungsliste.AltKonto, out double pAltKonto))
                        {
                            Buchungsliste.AltKonto = pAltKonto.ToString();
                        }
                    }

                    bool boolIgnore = false;
                    // The skip-list check works as in Kontenblatt, and listed accounts are dropped
                    // without a note.
                    if (double.TryParse(Buchungsliste.AltKonto, out double pPAltKonto))
                    {
                        boolIgnore = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungsliste.AltKonto).ToString());
                    }
                    else
                    {
                        boolIgnore = kontenrahmen_Alt.SkipKonto_Check(Buchungsliste.AltKonto);
                    }

                    if (boolIgnore == true) continue;

                    Buchungsliste.KONTO = Buchungsliste.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkontoliste).ToString();
                    if (Buchungsliste.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungsliste);
                        continue;
                    }

                    // The converted values are saved because Buchungsliste is replaced by a fresh
                    // Buchung for each booking generated below.
                    AltKontoTemp = Buchungsliste.AltKonto;
                    KontoTemp = Buchungsliste.KONTO;
                    KntoZusatzTemp = Buchungsliste.UKONTO_KONTO;
                    // Ebbestände in Sachkonten und Personenkonten
                    // verschovon in die Sachkonten
                    if (Buchungsliste.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() | Buchungsliste.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() | Buchungsliste.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    // Column 4 is negated, so -500 in the file becomes an opening booking of 500.
                    SaldoListe.EbSaldo = (Convert.ToDouble(zeile[4].Replace("\"", ""))) * -1; // Im BeSt-Saldo wird aus einem SOLL ein Haben gemacht

                    if (SaldoListe.EbSaldo != 0)
                    {
                        Buchungsliste = new Buchung();
                        Unterkontoliste = new Unterkonto();
                        Buchungsliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchungsliste.BUCHUNGSKREIS = vKreis;
                        Buchungsliste.BUCHUNGSSL = "7";
                        Buchungsliste.AltKonto = AltKontoTemp;
                        Buchungsliste.KONTO = KontoTemp;
                        Buchungsliste.UKONTO_KONTO = KntoZusatzTemp;
                        // The contra account is chosen by range: the old account times the ledger
                        // multiplier at or below the ledger end uses the ledger carry-forward
                        // account. Otherwise, within the customer range after the person
                        // multiplier, the customer one is used; anything else uses the supplier
                        // carry-forward account.
                        if (Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            Buchungsliste.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();

                        }
                        else if (Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchungsliste.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            Buchungsliste.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            Buchungsliste.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        Buchungsliste.BETRAG = SaldoListe.EbSaldo;
                        // Opening bookings always fall in fiscal month 1. The document number
                        // joins account and month, so account 1200 gives "1200_1".
                        Buchungsliste.WjMonat = 1;
                        Buchungsliste.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungsliste.WjMonat)).ToShortDateString();
                        Buchungsliste.KaldenderJahrMonat = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchungsliste.KaldenderJahrJahr = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Year.ToString();

                        // Die Belegdaten sind für den manuellen Import egal, aber für den Agenten werden Beleg und Nummerkreis gebraucht.
                        Buchungsliste.BELEGDATUM = Buchungsliste.BUCHUNGSDATUMTAG;
                        Buchungsliste.BELEGNR = Buchungsliste.KONTO + "_" + Buchungsliste.WjMonat.ToString();
                        Buchungsliste.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungsliste);
                    }
                    // Column 5, the debit total, is booked with key "4" against the clearing
                    // account. Its month comes from Saldo_LetzterMonat_WjMonat, which is passed
                    // the WjMonat of the fresh Buchung.
                    SaldoListe.JvkzSoll = Convert.ToDouble(zeile[5].Replace("\"", ""));
                    if (SaldoListe.JvkzSoll != 0)
                    {
                        Buchungsliste = new Buchung();
                        Unterkontoliste = new Unterkonto();
                        Buchungsliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchungsliste.BUCHUNGSKREIS = vKreis;
                        Buchungsliste.BUCHUNGSSL = "4";
                        Buchungsliste.AltKonto = AltKontoTemp;
                        Buchungsliste.KONTO = KontoTemp;
                        Buchungsliste.UKONTO_KONTO = KntoZusatzTemp;
                        Buchungsliste.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungsliste.BETRAG = SaldoListe.JvkzSoll;
                        Buchungsliste.WjMonat = SaldoListe.Saldo_LetzterMonat_WjMonat(Buchungsliste.WjMonat, faktoren);
                        Buchungsliste.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungsliste.WjMonat)).ToShortDateString();
                        Buchungsliste.KaldenderJahrMonat = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchungsliste.KaldenderJahrJahr = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Year.ToString();
                        // Die Belegdaten sind für den manuellen Import egal, aber für den Agenten werden Beleg und Nummerkreis gebraucht.
                        Buchungsliste.BELEGDATUM = Buchungsliste.BUCHUNGSDATUMTAG;
                        Buchungsliste.BELEGNR = Buchungsliste.KONTO + "_" + Buchungsliste.WjMonat.ToString();
                        Buchungsliste.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungsliste);
                    }
                    // Column 6, the credit total, is handled like the debit total but with a
                    // negated amount, so 200 becomes -200.
                    SaldoListe.JvkZHaben = Convert.ToDouble(zeile[6].Replace("\"", ""));
                    if (SaldoListe.JvkZHaben != 0)
                    {
                        Buchungsliste = new Buchung();
                        Unterkontoliste = new Unterkonto();
                        Buchungsliste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchungsliste.BUCHUNGSKREIS = vKreis;
                        Buchungsliste.BUCHUNGSSL = "4";
                        Buchungsliste.AltKonto = AltKontoTemp;
                        Buchungsliste.KONTO = KontoTemp;
                        Buchungsliste.UKONTO_KONTO = KntoZusatzTemp;
                        Buchungsliste.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungsliste.BETRAG = SaldoListe.JvkZHaben * -1; // wegen SOLLHABEN!
                        Buchungsliste.WjMonat = SaldoListe.Saldo_LetzterMonat_WjMonat(Buchungsliste.WjMonat, faktoren);
                        Buchungsliste.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungsliste.WjMonat)).ToShortDateString();
                        Buchungsliste.KaldenderJahrMonat = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchungsliste.KaldenderJahrJahr = DateTime.Parse(Buchungsliste.BUCHUNGSDATUMTAG).Year.ToString();
                        // Die Belegdaten sind für den manuellen Import egal, aber für den Agenten werden Beleg und Nummerkreis gebraucht.
                        Buchungsliste.BELEGDATUM = Buchungsliste.BUCHUNGSDATUMTAG;
                        Buchungsliste.BELEGNR = Buchungsliste.KONTO + "_" + Buchungsliste.WjMonat.ToString();
                        Buchungsliste.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungsliste);
                    }
                }
                catch (Exception ex)
                {
                    // Buchungsliste here is the object current when the error occurred, possibly a
                    // booking already added. Bookings from earlier rows, and from earlier steps of
                    // the same row, stay in ListeBuchung.
                    var result_Ex = Buchungsliste.ErrorResult(ex, i).ToString();
                    if (result_Ex == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
        }

        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row becomes one Saldo dated at the fiscal-year end and set against the clearing
            // account. It is filed as a ledger, customer or supplier balance by its converted
            // number.
            var listeD061EbSalden = Faktoren.PrepareData(path, new[] { "\t" }, encoding);

            int i = 0;

            foreach (var zeile in listeD061EbSalden)
            {
                i++;
                var SaldoListe = new Saldo();
                try
                {
                    if (zeile.Length < 2)
                    {
                        continue;
                    }

                    if (zeile[0].Replace("\"", "").Contains("@"))
                    {
                        continue;
                    }

                    SaldoListe.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    SaldoListe.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    SaldoListe.MANDANT = faktoren.Mandant_Nummer_Neu;
                    SaldoListe.AltKonto = zeile[0].Replace("\"", "");
                    // Only the part before a dot is kept; unlike the ledger load, no sub-account
                    // is created.
                    SaldoListe.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(SaldoListe.AltKonto, faktoren.KrWechselAktiv);
                    string[] Konterweiterung = SaldoListe.KONTO.Split('.');
                    if (Konterweiterung.Length > 1)
                    {
                        SaldoListe.KONTO = Konterweiterung[0];
                    }

                    // Ausnahme für Nummernverlängerung
                    SaldoListe.NEU_KontoNummernErweiternKonto(Convert.ToInt64(SaldoListe.KONTO), SaldoListe.AltKonto, faktoren);

                    SaldoListe.BEZEICHNUNG = zeile[1].Replace("\"", "");
                    // A negative saved value means credit: it is stored as a positive EbHaben,
                    // while zero or a positive value goes to EbSoll. For example, -500 in the file
                    // gives EbSaldo 500 and EbSoll 500.
                    SaldoListe.EbSaldo = (Convert.ToDouble(zeile[4].Replace("\"", ""))) * -1; // Im BeSt-Saldo wird aus einem SOLL ein Haben gemacht
                    if (SaldoListe.EbSaldo < 0)
                    {
                        SaldoListe.EbHaben = SaldoListe.EbSaldo * -1;
                    }
                    else
                    {
                        SaldoListe.EbSoll = SaldoListe.EbSaldo;
                    }

                    SaldoListe.JvkzSoll = Convert.ToDouble(zeile[5].Replace("\"", ""));
                    SaldoListe.JvkZHaben = Convert.ToDouble(zeile[6].Replace("\"", ""));

                    // The raw debit and credit totals are passed a second time so that
                    // SaldoLetzterMonat can work out the values for the last month.
                    SaldoListe.SaldoLetzterMonat(Convert.ToDouble(zeile[5].Replace("\"", "")), Convert.ToDouble(zeile[6].Replace("\"", "")), faktoren);

                    // Year movement is debit minus credit and the end balance is the opening
                    // balance plus that movement, both rounded to two places. Using the row above
                    // with 1000 and 200, the movement is 800 and the end balance 1300.
                    SaldoListe.JahrBewegung = Math.Round(SaldoListe.JvkzSoll - SaldoListe.JvkZHaben, 2);
                    SaldoListe.EndSaldo = Math.Round(SaldoListe.EbSaldo + SaldoListe.JahrBewegung, 2);

                    //Kontenart
                    if ((Convert.ToInt64(SaldoListe.KONTO) < faktoren.Neu_Skr_Von_Debitoren))
                    {
                        SaldoListe.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(SaldoListe);
                    }
                    else if (Convert.ToInt64(SaldoListe.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(SaldoListe.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        SaldoListe.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(SaldoListe);
                    }
                    else
                    {
                        SaldoListe.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(SaldoListe);
                    }
                }
                catch (Exception ex)
                {
                    var result_Ex = SaldoListe.ErrorResult(ex, i).ToString();
                    if (result_Ex == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            try
            {
                // Only the ledger balances are sorted here; customer and supplier balances stay in
                // file order. A non-numeric KONTO leaves the list unsorted, because the catch
                // swallows the error.
                var vListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(SaldoSachkonten => Convert.ToInt64(SaldoSachkonten.KONTO));
                thirdPartyProvidersImport.ListeSaldenSachkonten = vListeSaldenSachkonten.ToList();
            }
            catch (Exception )
            { }
        }
    }
}
