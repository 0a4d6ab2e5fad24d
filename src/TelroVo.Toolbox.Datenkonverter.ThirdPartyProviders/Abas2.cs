/*
 * Turns an abas-style export folder into client master data, person and general ledger accounts,
 * postings and balance lists for the converter. CanConvert and MandantenstammAusWirtschaftsjahr
 * run first: one recognises the export by its file names, the other reads the client from the
 * index XML files and works out account lengths from kontenstamm_h.csv. DatenEinlesen then finds
 * the CSV files and registers the carry-forward accounts to skip. It calls the readers in a fixed
 * order: debtors, creditors, general ledger accounts, postings, then the three balance lists. The
 * master readers fill the shared Dict_Beschriftungen, which the balance readers use to label their
 * rows, so the master files must be read first. Every read uses the encoding property.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using System.Linq;
using System.Xml;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using System.Globalization;
using TelroVo.Toolbox.Common.Ausgabe;



namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. Apart from the encoding property, the only state kept
    /// between calls is the two private dictionaries further down, and they live as long as the
    /// instance does.
    /// </summary>
    class Abas2 : IThirdPartyProvider
    {
        #region Properties

        


        /// <summary>
        /// A fixed processing mode reported to the host. Buchungen_R follows it by posting every
        /// amount against faktoren.Neu_Skr_VerrechnungsKonto instead of a real counter account.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }



        /// <summary>
        /// Auto-properties that the host sets and reads. No method in this class looks at
        /// Automatically, cbx_Aufbereitung_Enabled or Buchungskreisverwaltung.
        /// </summary>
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



        /// <summary>
        /// Constant capability answers. This provider reports neither controlling nor tax-key
        /// handling.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }



        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }



        /// <summary>
        /// The chk_ Enabled/Checked pairs tell the host how to preset its import options. Fixed
        /// assets, open items and balance lists are off and locked. Client master is checked but
        /// locked. Bookings, debtors, creditors and general ledger are checked and can be changed.
        /// DatenEinlesen still reads the balance files whenever they exist, whatever these flags
        /// say.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

        public bool chk_Buchungen_Enabled
        {
            get { return true; }
        }

        public bool chk_Buchungen_Checked
        {
            get { return true; }
        }

        public bool chk_Debitoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get { return true; }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Enabled
        {
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        public bool chk_Mandant_Enabled
        {
            get { return false; }
        }

        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        public bool chk_OpListen_Enabled
        {
            get { return false; }
        }

        public bool chk_OpListen_Checked
        {
            get { return false; }
        }

        public bool chk_Sachkonten_Enabled
        {
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Enabled
        {
            get { return false; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Constant answers to the host: documents are not prepared, free fields are supported and
        /// the standard skip-account handling is active.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }



        public bool FreieFelder
        {
            get { return true; }
        }




        public bool skipKonten_Standard
        {
            get { return true; }
        }



        /// <summary>
        /// Prefix options the host shows. Unlocking is allowed, but both the replace and prepend
        /// boxes start unchecked and disabled. The prefixes the readers actually use come from
        /// faktoren.Praefix_Personen_Voranstellen, Praefix_Debitor and Praefix_Kreditor.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return true; }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }

        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get { return false; }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get { return false; }
        }

        /// <summary>
        /// Fixed numbers returned to the host. No method in this class reads
        /// Praefix_Txt_Debitoren_Value or Praefix_Txt_Kreditoren_Value.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 1; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 7; }
        }



        /// <summary>
        /// Object.ToString is not overridden, so this returns the full type name. Callers take the
        /// part after the last dot: "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Abas2"
        /// becomes "Abas2", which is stored as the client's provider and used in the error for
        /// several fiscal years.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }

        #endregion



        #region CanConvert

        /// <summary>
        /// Decides whether a set of paths looks like this export. Only file names are compared,
        /// lower-cased, so the folder part of each path plays no role and duplicates do not matter.
        /// The three CSV names must match exactly. The fourth test is a substring test, so any name
        /// containing "index" counts.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Dateiname1 = "buchungen_r.csv";
            string Dateiname2 = "kontenstamm_h.csv";
            string Dateiname3 = "kontoverkehrszahlen_h.csv";
            string Dateiname4 = "index";
            
            bool file_1 = false;
            bool file_2 = false;
            bool file_3 = false;
            bool file_4 = false;
            FileInfo fileinfo = null;

            // FileInfo only splits the path here; it does not check that the file exists.
            foreach (string pfad in FremdanbieterInfos)
            {
                fileinfo = new FileInfo(pfad);

                if (fileinfo.Name.ToLower().Equals(Dateiname1))
                {
                    file_1 = true;
                }
                if (fileinfo.Name.ToLower().Equals(Dateiname2))
                {
                    file_2 = true;
                }
                if (fileinfo.Name.ToLower().Equals(Dateiname3))
                {
                    file_3 = true;
                }
                // Contains rather than Equals, so "index.xml", "index_1.xml" and even
                // "myindexfile.txt" all satisfy the fourth requirement.
                if (fileinfo.Name.ToLower().Contains(Dateiname4))
                {
                    file_4 = true;
                }
            }

            // All four flags must be true. With an empty sequence every flag stays false and the
            // result is false.
            return (file_1 & file_2 & file_4 & file_3);
        }

        #endregion



        #region Remarks

        /// <summary>
        /// The list of provider keys this class answers for. SetControls is the only reader in this
        /// class.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> embeddedProvider = new List<string>();
            embeddedProvider.Add("abas2");
            return embeddedProvider;
        }

        /// <summary>
        /// Returns true only when ProviderName equals "abas2" exactly. The comparison is ordinal
        /// and case-sensitive, so "Abas2" yields false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool setConterolStates = false;

            foreach (string Str in this.EmbeddedProvider())
            {
                if (Str == ProviderName)
                {
                    setConterolStates = true;
                    break;
                }
            }
            return setConterolStates;
        }





        /// <summary>
        /// Builds a single client record for the period folder and always returns a list holding
        /// exactly that record. The caller tells the outcome by Result and by an empty
        /// Mandantennummer. The order of work is: detection check, test for exactly one postings
        /// file, client name and place from index XML, general ledger and person account lengths
        /// from kontenstamm_h.csv, and finally any saved client data from dtb_mandant2.csv.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Liste_Mandantenstamm = new List<Mandantenstamm>();

            FileInfo fileinfo;
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // In manual mode, Analyse.FremdanbieterCheckManuell decides and sets Result. In
            // automatic mode detection has already been done, so Result is forced to true.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // When the manual check fails and ErrorResult answers "OK", the record returns early
            // with an empty client number. With any other answer, control skips the whole else
            // branch and the unfilled record is still added and returned at the end.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Liste_Mandantenstamm.Add(mandantenstamm);
                    return Liste_Mandantenstamm;
                }
            }
            else
            {
                List<string> Dateien_buchungen_R = new List<string>();
                // Counts every buchungen_r.csv below the period folder, subfolders included. One
                // file stands for one fiscal year.
                Dateien_buchungen_R = Directory.EnumerateFiles(PathZeitraum, "buchungen_r.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one postings file means several fiscal years are mixed. The error is
                // reported through Error_AnzahlJahre_Result with the short class name, and the
                // record is returned with Result false and no client number. Zero files passes
                // this check and processing continues.
                if (Dateien_buchungen_R.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(Dateien_buchungen_R.Count, this.NameDerKlasse.Split('.').Last()).ToString();
                    Dateien_buchungen_R.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Liste_Mandantenstamm.Add(mandantenstamm);
                    return Liste_Mandantenstamm;
                }



                try
                {
                    // Every index*.xml anywhere below the folder is read. All of them write into
                    // the same record, so with several files or several DataSupplier elements the
                    // last one enumerated wins.
                    foreach (string datei in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
                    {
                        fileinfo = new FileInfo(datei);
                        string dateiPfad = fileinfo.FullName;
                        string dateiUnterOrdner = fileinfo.Directory.Name;

                        List<string> daten = new List<string>();
                        XmlDocument doc_2 = new XmlDocument();
                        doc_2.Load(dateiPfad);
                        // GetElementsByTagName searches the whole document tree, not just direct
                        // children of the root.
                        XmlNodeList personNodes = doc_2.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int indx = 0; indx < personNodes.Count; indx++)
                        {
                            // Removing every "/" turns closing tags into opening tags, so they can
                            // be split on below. For example, "<Name>Muster
                            // GmbH</Name><Location>Ulm</Location>" becomes "<Name>Muster
                            // GmbH<Name><Location>Ulm<Location>". Slashes inside the values are
                            // lost as well.
                            daten.Add(personNodes[indx].InnerXml.Replace(@"/", string.Empty));
                        }
                        for (int i = 0; i < daten.Count; i++)
                        {
                            // Continuing the example, the split gives ["", "Muster GmbH", "",
                            // "Ulm", ""], so index 1 holds the name and index 3 the location. If
                            // an element has no Location tag, data[3] does not exist and the
                            // exception goes to the catch below.
                            string[] sep = new string[] { "<Name>", "<Location>", "<Comment>" };
                            string[] data = daten[i].Split(sep, System.StringSplitOptions.None);
                            // InnerXml keeps entities escaped, so an ampersand in the name arrives
                            // as "&amp;" and is written out as the word "und".
                            string Name = data[1].Replace("&amp;", "und");
                            string Ort = data[3];
                            // The same name goes into Name1 and Kurzbezeichnung. PathOriginalFibu
                            // is the folder holding the index file, and Result is set to true
                            // again for every supplier element read.
                            mandantenstamm.Beraternummer = "0";
                            mandantenstamm.Name1 = Name;
                            mandantenstamm.Kurzbezeichnung = Name;
                            mandantenstamm.Ort = Ort;
                            mandantenstamm.PathOriginalFibu = fileinfo.DirectoryName;
                            mandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure while reading the XML is only shown to the user. Processing
                    // continues with the length detection below, using whatever fields were set so
                    // far.
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }




                //Ermittlung Lagen
                try
                {

                    // Length detection. Only the first kontenstamm_h.csv found is used. Columns
                    // are separated by ";" and quotes are stripped: column 1 holds the row kind
                    // ("konto", "kunde", "lieferant"), column 2 the account number and column 4
                    // the description.
                    List<string> Konten_Stamm = new List<string>();
                    List<string> konten_Stamm_Daten = new List<string>();
                    List<int> Laenge_Personenkonten = new List<int>();
                    List<int> Debitoren_Length = new List<int>();
                    List<int> Kreditoren_Length = new List<int>();
                    Konten_Stamm = Directory.EnumerateFiles(PathZeitraum, "kontenstamm_h.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (Konten_Stamm.Count > 0)
                    {
                        // indexKonto points at the description column and index at the number
                        // column of a kontenstamm row.
                        int indexKonto = 4;
                        
                        int index = 2;
                        string Laenge_Bank = string.Empty;
                        string Laenge_FHRAL = string.Empty;
                        string Laenge_GELTRANSIT = string.Empty;
                        string Laenge_KASSE = string.Empty;
                        string Laenge_KREDITOREN = string.Empty;
                        string Laenge_KREDITOREN_GK = string.Empty;
                        string Laenge_VERLIEFLEI = string.Empty;
                        
                        // Read with the encoding property so umlauts in descriptions compare
                        // correctly with the lower-cased prefixes below. A line with fewer than
                        // five fields makes ElementAt throw, which ends the whole detection block
                        // in the catch.
                        konten_Stamm_Daten = File.ReadAllLines(Konten_Stamm[0], encoding).ToList();
                        // Each of these five loops takes the number of the first "konto" row whose
                        // description starts with the given text. It stops at that row, so later
                        // matches are ignored, and the length stays an empty string when no row
                        // matches.
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {
                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "konto" & konten_Stamm_Daten[i].Split(';').ElementAt(indexKonto).Replace(@"""", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Laenge_Bank = konten_Stamm_Daten[i].Split(';').ElementAt(index).Replace(@"""", string.Empty);
                                // Going through Int64 drops leading zeros, so "0001200" becomes
                                // "1200". A non-numeric number column throws and ends the
                                // detection block.
                                Laenge_Bank = Convert.ToString(Convert.ToInt64(Laenge_Bank));
                                break;
                            }
                        }
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {
                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "konto" & konten_Stamm_Daten[i].Split(';').ElementAt(indexKonto).Replace(@"""", string.Empty).ToLower().StartsWith("ford. aus lief. u. leist."))
                            {
                                Laenge_FHRAL = konten_Stamm_Daten[i].Split(';').ElementAt(index).Replace(@"""", string.Empty);
                                Laenge_FHRAL = Convert.ToString(Convert.ToInt64(Laenge_FHRAL));
                                break;
                            }
                        }
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {
                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "konto" & konten_Stamm_Daten[i].Split(';').ElementAt(indexKonto).Replace(@"""", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Laenge_GELTRANSIT = konten_Stamm_Daten[i].Split(';').ElementAt(index).Replace(@"""", string.Empty);
                                Laenge_GELTRANSIT = Convert.ToString(Convert.ToInt64(Laenge_GELTRANSIT));
                                break;
                            }
                        }
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {
                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "konto" & konten_Stamm_Daten[i].Split(';').ElementAt(indexKonto).Replace(@"""", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Laenge_KASSE = konten_Stamm_Daten[i].Split(';').ElementAt(index).Replace(@"""", string.Empty);
                                Laenge_KASSE = Convert.ToString(Convert.ToInt64(Laenge_KASSE));
                                break;
                            }
                        }
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {
                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "konto" & konten_Stamm_Daten[i].Split(';').ElementAt(indexKonto).Replace(@"""", string.Empty).ToLower().StartsWith("verb. aus lief. u. leist."))
                            {
                                Laenge_VERLIEFLEI = konten_Stamm_Daten[i].Split(';').ElementAt(index).Replace(@"""", string.Empty);
                                Laenge_VERLIEFLEI = Convert.ToString(Convert.ToInt64(Laenge_VERLIEFLEI));
                                break;
                            }
                        }

                        // SkrParameter receives the reference account numbers found above and
                        // derives the general ledger chart settings from them. The length of
                        // general ledger accounts is then marked as detected rather than entered.
                        mandantenstamm.SkrParameter(mandantenstamm, Laenge_Bank, Laenge_FHRAL, Laenge_GELTRANSIT, Laenge_KASSE, Laenge_KREDITOREN_GK, Laenge_KREDITOREN, Laenge_VERLIEFLEI);
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                    }


                    // konten_Stamm_Daten is still empty when no kontenstamm_h.csv exists, so this
                    // loop then collects nothing and Personen_Laengen gets empty lists.
                    if (konten_Stamm_Daten.Count > 0)
                    {
                        for (int i = 0; i < konten_Stamm_Daten.Count; i++)
                        {

                            if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "kunde")
                            {
                                string value = konten_Stamm_Daten[i].Split(';').ElementAt(2).Replace(@"""", string.Empty);
                                double TryParseValue;
                                // Parsing as double and printing it again strips leading zeros
                                // before the length is taken: "0010001" becomes 10001, length 5.
                                // Rows whose number does not parse are left out of the length
                                // lists.
                                if (double.TryParse(value, out TryParseValue))
                                {
                                    value = TryParseValue.ToString();
                                    Laenge_Personenkonten.Add(value.Length);
                                    Debitoren_Length.Add(value.Length);
                                }
                            }

                            else if (konten_Stamm_Daten[i].Split(';').ElementAt(1).Replace(@"""", string.Empty).ToLower() == "lieferant")
                            {
                                string value = konten_Stamm_Daten[i].Split(';').ElementAt(2).Replace(@"""", string.Empty);
                                double TryParseValue;
                                if (double.TryParse(value, out TryParseValue))
                                {
                                    value = TryParseValue.ToString();
                                    Laenge_Personenkonten.Add(value.Length);
                                    Kreditoren_Length.Add(value.Length);
                                }
                            }
                        }
                    }


                    // Personen_Laengen turns the collected lengths into the min, max and common
                    // person-account lengths and sets Result. A false Result ends the method with
                    // an empty client number.
                    mandantenstamm.Personen_Laengen(mandantenstamm, Debitoren_Length, Kreditoren_Length, Laenge_Personenkonten);

                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        Liste_Mandantenstamm.Add(mandantenstamm);
                        return Liste_Mandantenstamm;
                    }
                    // Only when a common person-account length was found are the min/max and
                    // common lengths normalised through Int64 (for example "05" becomes "5") and
                    // marked as detected. Any non-numeric value here throws into the catch and the
                    // remaining fields stay as they were.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                    {
                        mandantenstamm.Laenge_Debitoren_Min = Convert.ToString((Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Min)));
                        mandantenstamm.Laenge_Kreditoren_Min = Convert.ToString((Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Min)));
                        mandantenstamm.Laenge_Debitoren_Max = Convert.ToString((Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Max)));
                        mandantenstamm.Laenge_Kreditoren_Max = Convert.ToString((Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Max)));



                        mandantenstamm.LaengePersonenkonten = Convert.ToString((Convert.ToInt64(mandantenstamm.LaengePersonenkonten)));

                        mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }


                    // Frees the file content. Any exception in this block is only shown to the
                    // user, so the method continues to the saved-client lookup either way.
                    Laenge_Personenkonten.Clear();
                    Konten_Stamm.Clear();
                    konten_Stamm_Daten.Clear();
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }





                // If a dtb_mandant2.csv exists anywhere below the folder,
                // MandantenstammGespeichert is given every path found and fills the record from
                // that saved client data.
                List<string> ListMdbs = new List<string>();

                ListMdbs = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (ListMdbs.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, ListMdbs);
                }

            }

            // Reached by the normal path and by a failed manual check whose ErrorResult was not
            // "OK".
            Liste_Mandantenstamm.Add(mandantenstamm);
            return Liste_Mandantenstamm;
        }



        /// <summary>
        /// Reads all data of one period into thirdPartyProvidersImport. It finds the files below
        /// faktoren.Path_Import, adds the carry-forward accounts to
        /// kontenrahmen_Alt.dictSkipkonten, then runs the readers. Debtors, creditors and general
        /// ledger accounts must come before the balance readers, because those look up labels in
        /// Dict_Beschriftungen. Postings must also come before the balance readers, because those
        /// append opening-balance postings to the same ListeBuchung.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo info;
            string path_Debitoren = string.Empty;
            string path_Kreditoren = string.Empty;
            string path_Sachkontenstamm = string.Empty;
            string buchungen_R = string.Empty;
            string kontoverkehrszahlen_h = string.Empty;
            string kundenverkehrzahlen_h = string.Empty;
            string lieferantenverkehrzahlen_h = string.Empty;

            #region Dateipfade ermitteln
            // All CSV files in all subfolders are checked by lower-cased name. If the same name
            // appears in more than one folder, the path enumerated last is kept.
            foreach (string datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                info = new FileInfo(datei);
                string dateiName = info.Name.ToLower();

                if (dateiName.Equals("kontenstamm_h.csv"))
                {
                    // kontenstamm_h.csv holds debtors, creditors and general ledger accounts in
                    // one file. Each reader keeps only its own row kind and gets the path only
                    // when its option is ticked.
                    if (faktoren.Chk_Sachkonten)
                        path_Sachkontenstamm = info.FullName;
                    if (faktoren.Chk_Debitoren)
                        path_Debitoren       = info.FullName;
                    if (faktoren.Chk_Kreditoren)
                        path_Kreditoren      = info.FullName;
                }
                else if (dateiName.Equals("buchungen_r.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungen_R = info.FullName;
                    }
                }
                else if (dateiName.Equals("kontoverkehrszahlen_h.csv"))
                {
                     // The three balance files are taken without checking any option, so their
                     // readers run whenever the files exist.
                     kontoverkehrszahlen_h = info.FullName;
                }
                else if (dateiName.Equals("kundenverkehrzahlen_h.csv"))
                {
                     kundenverkehrzahlen_h = info.FullName;
                }
                else if (dateiName.Equals("lieferantenverkehrzahlen_h.csv"))
                {
                     lieferantenverkehrzahlen_h = info.FullName;
                }
            }
            #endregion



            #region Skipkonten ermitteln

            // The multiplier shifts the base carry-forward numbers to the old chart's general
            // ledger length: it is 10 to the power (length − 4). For example, a length of 6 gives
            // 100, so a value of 9000 becomes the key "900000". For a length outside 4 to 15 the
            // multiplier stays 0, every product below becomes "0", and only the key "0" is added.
            long Multiplikator_VorZeichen = 0;

            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            {
                Multiplikator_VorZeichen = 1;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            {
                Multiplikator_VorZeichen = 10;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            {
                Multiplikator_VorZeichen = 100;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            {
                Multiplikator_VorZeichen = 1000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            {
                Multiplikator_VorZeichen = 10000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            {
                Multiplikator_VorZeichen = 100000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            {
                Multiplikator_VorZeichen = 1000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
            {
                Multiplikator_VorZeichen = 10000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
            {
                Multiplikator_VorZeichen = 100000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
            {
                Multiplikator_VorZeichen = 1000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
            {
                Multiplikator_VorZeichen = 10000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
            {
                Multiplikator_VorZeichen = 100000000000;
            }


            //Sachkonten
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten1 * Multiplikator_VorZeichen))))
            {
                // Each product is added as a decimal string with value 0. The ContainsKey guard is
                // needed because dictSkipkonten may already hold the key and two sources can give
                // the same number; Add would throw on a duplicate key. SkipKonto_Check later
                // compares account numbers in the same string form, without leading zeros.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten1 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten2 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten2 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten3 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten3 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten4 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten4 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten5 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten5 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten6 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten6 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten7 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvSachkonten7 * Multiplikator_VorZeichen)), 0);
            }
            //Personen
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvDebitoren * Multiplikator_VorZeichen))))
            {
                // The debtor and creditor carry-forward bases get the same multiplier as the
                // general ledger ones, so they too are scaled to the general ledger length.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvDebitoren * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvDebitoren2 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvDebitoren2 * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvKreditoren * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvKreditoren * Multiplikator_VorZeichen)), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((kontenrahmen_Alt.AltSvKreditoren2 * Multiplikator_VorZeichen))))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((kontenrahmen_Alt.AltSvKreditoren2 * Multiplikator_VorZeichen)), 0);
            }
            //abas Aktivierung/Deaktivierung
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99001"))
            {
                // These two keys are fixed literal strings and are not scaled by the multiplier.
                kontenrahmen_Alt.dictSkipkonten.Add("99001", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99002"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("99002", 0);
            }
            #endregion



            #region Datenabruf
            // Each master reader runs only if its path was set above. All three share the
            // kontenstamm path and pick out their own rows.
            if (!string.IsNullOrEmpty(path_Debitoren))
            {
                DebitorenStamm(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Kreditoren))
            {
                KreditorenStamm(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Sachkontenstamm))
            {
                SachkontenStamm(path_Sachkontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Postings are read only when the option was set. faktoren.Abbruch can be set while
            // they are read, and if it is, the balance lists are not read at all.
            if (!string.IsNullOrEmpty(buchungen_R))
            {
                Buchungen_R(buchungen_R, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                if (faktoren.Abbruch)
                {
                    return;
                }
            }

            // Each balance reader runs on its own file. A failure in one does not stop the next,
            // unless its error dialog ends that reader early.
            if (!string.IsNullOrEmpty(kontoverkehrszahlen_h))
            {
                Salden_Sachkonten(kontoverkehrszahlen_h, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(kundenverkehrzahlen_h))
            {
                Salden_Debitoren(kundenverkehrzahlen_h, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(lieferantenverkehrzahlen_h))
            {
                Salden_Kreditoren(lieferantenverkehrzahlen_h, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
        }


        /// <summary>
        /// Maps an old person-account number to a compression account. The master readers only read
        /// it: when AltKonto is not a key, VERDICHTKONTO stays empty and no compression conversion
        /// happens.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// New account number to short label. It is filled by the three master readers and read by
        /// the three balance readers. The first label stored for a number wins, and the dictionary
        /// is never cleared, so entries stay for the life of this instance.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Reads the "kunde" rows of kontenstamm_h.csv into ListeStammDebitoren. For each row it
        /// normalises the old number, applies the optional prefix, maps it to the new chart, scales
        /// it and checks it against the debtor range. Accounts that cannot be mapped or fall out of
        /// range go to the static hint list instead of the master list.
        /// </summary>
        private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits every line at ";". Nothing is skipped here, because a header line
            // fails the "kunde" test anyway.
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            // indx counts every row, including rows of other kinds, so the number passed to
            // ErrorResult is the 1-based row position in the file.
            foreach (string[] row in datenausgeber)
            {
                indx++;
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG  = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (row[1].Replace(@"""", string.Empty).ToLower().Equals("kunde"))
                    {
                        personenkonto.AltKonto = row[2].Replace(@"""", string.Empty);

                        double TryParseValue;
                        // Strips leading zeros, so "000123" becomes "123". This normalised form is
                        // also the key used for Dict_Verdichtung, so prefix and compression
                        // lookups see the same string.
                        if (double.TryParse(personenkonto.AltKonto, out TryParseValue))
                        {
                            personenkonto.AltKonto = TryParseValue.ToString();
                        }

                        // The prefix is put in front as text: prefix 1 and "123" give "1123".
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        }


                        // A non-numeric result means the old number has no valid mapping. With a
                        // chart change active, the row is dropped silently. Without one, it is
                        // marked Abgelehnt and listed in the hint list.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out TryParseValue))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // The multiplier is applied only when it is greater than 1. For example,
                        // 1123 × 10 gives "11230".
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }


                        // The scaled number must lie within Neu_Skr_Von_Debitoren to
                        // Neu_Skr_Bis_Debitoren, both ends included. Error_Multiplizieren asks the
                        // user: OK skips the account into the hint list, any other answer returns
                        // at once and also skips the sorting at the end.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                        
                        // Column 3 is the short label and column 4 the long one. An empty long
                        // label is filled from the short one.
                        personenkonto.KURZBEZ = row[3].Replace(@"""", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG = row[4].Replace(@"""", string.Empty).TrimEnd();

                        if (string.IsNullOrEmpty(personenkonto.BEZEICHNUNG))
                        {
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }

                        string konto_Verdichten = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                        {
                            konto_Verdichten = Dict_Verdichtung[personenkonto.AltKonto];
                        }
                        personenkonto.VERDICHTKONTO = konto_Verdichten;


                        // A found compression account is mapped through the general ledger chart
                        // and then widened by VerdichtungskontoErweitern. A non-numeric mapping
                        // result makes Convert.ToInt64 throw, and the row then goes to the catch
                        // below.
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        // Only the first label per new account number is kept. A creditor or
                        // general ledger account with the same number read later does not replace
                        // it.
                        if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO)) Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception and the row number. "OK" continues with the
                    // next row; any other answer ends the reader without sorting.
                    if (personenkonto.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();

            try
            {
                // Sorts by numeric new account number. If a KONTO does not parse, the exception is
                // swallowed and the list keeps file order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }



        /// <summary>
        /// Same steps as DebitorenStamm for "lieferant" rows. It uses Praefix_Kreditor, the
        /// creditor range Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren and type "K", and fills
        /// ListeStammKreditoren.
        /// </summary>
        private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            foreach (string[] row in datenausgeber)
            {
                indx++;
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG  = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Only creditor rows are kept. The "kunde" and "konto" rows of the same file
                    // are skipped here.
                    if (row[1].Replace(@"""", string.Empty).ToLower().Equals("lieferant"))
                    {
                        personenkonto.AltKonto = row[2].Replace(@"""", string.Empty);

                        double TryParseValue;
                        if (double.TryParse(personenkonto.AltKonto, out TryParseValue))
                        {
                            personenkonto.AltKonto = TryParseValue.ToString();
                        }

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;
                        }


                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out TryParseValue))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }



                        // An account out of the creditor range is handled the same way as for
                        // debtors: OK skips it into the hint list, anything else ends the reader
                        // at once.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        
                        personenkonto.KURZBEZ = row[3].Replace(@"""", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG = row[4].Replace(@"""", string.Empty).TrimEnd();

                        if (string.IsNullOrEmpty(personenkonto.BEZEICHNUNG))
                        {
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }

                        string konto_Verdichten = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                        {
                            konto_Verdichten = Dict_Verdichtung[personenkonto.AltKonto];
                        }
                        personenkonto.VERDICHTKONTO = konto_Verdichten;


                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        // Shares Dict_Beschriftungen with the debtor reader. A creditor whose new
                        // number is already there keeps the earlier label.
                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO)) Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }



        /// <summary>
        /// Reads the "konto" rows into general ledger master data. It maps each number to the new
        /// chart, splits mapped numbers of the form main.sub into a main account plus a sub-account
        /// record, and removes duplicates that map to the same new number before sorting.
        /// </summary>
        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Sachkonto> KontenAusDatenausgeber = new List<Sachkonto>();
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            foreach (string[] row in datenausgeber)
            {
                indx++;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT =    faktoren.Mandant_Nummer_Neu;

                    // Column 4 supplies both the long and the short label. Column 3 is not used
                    // for general ledger accounts.
                    if (row[1].Replace(@"""", string.Empty).ToLower().Equals("konto"))
                    {
                        sachkonto.AltKonto = row[2].Replace(@"""", string.Empty);
                        double TryParseValue;
                        if (double.TryParse(sachkonto.AltKonto, out TryParseValue))
                        {
                            sachkonto.AltKonto = TryParseValue.ToString();
                        }

                        sachkonto.BEZEICHNUNG = row[4].Replace(@"""", string.Empty).TrimEnd();
                        sachkonto.KURZBEZ     = row[4].Replace(@"""", string.Empty).TrimEnd();

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A mapping result with a dot, such as "4400.01", means a sub-account.
                        // KONTO becomes "4400", the part "01" and the original label go to
                        // UnterkontoSachkontoErmitteln, and the main account's labels are cleared.
                        // Convert.ToInt64 on Mandant_Nummer_Neu throws for a non-numeric client
                        // number, which sends the row to the catch.
                        string[] parts = sachkonto.KONTO.Split(new Char[] { '.' });
                        if (parts.Length > 1)
                        {
                            sachkonto.KONTO = parts[0];                      
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, parts[1], sachkonto.BEZEICHNUNG, parts[0]);
                            sachkonto.KURZBEZ =  "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        double TryParseValue1;
                        // Only numeric numbers are widened by Sachkonto_Nummern_Erweitern. A
                        // non-numeric one is listed as rejected when no chart change is active,
                        // and is skipped either way.
                        if (double.TryParse(sachkonto.KONTO, out TryParseValue1))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            }
                            else
                            {
                                continue;
                            }
                            continue;
                        }

                        // The comparison runs after Sachkonto_Nummern_Erweitern, so it sees
                        // whatever KONTO that call leaves.
                        if (sachkonto.KONTO == "90800")
                        {
                            sachkonto.KONTENART = "0";
                            sachkonto.SATZART = "KA";
                        }


                        sachkonto.TypKonto = "S";
                        KontenAusDatenausgeber.Add(sachkonto);
                        // An account split into a sub-account stores an empty label here. If that
                        // happens first for a number, the main account keeps the empty label for
                        // the balance lists.
                        if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO)) Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);
                        // The sub-account record is kept only when UnterkontoSachkontoErmitteln
                        // marked it with SATZARTUKTO "UK", so rows without a dot add nothing.
                        if (unterkonto.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (sachkonto.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();


            // Several old accounts can map to the same new account, or to the same main account of
            // different sub-accounts. GroupBy keeps the first record of each new number in file
            // order, so each new account appears once.
            foreach (var group in KontenAusDatenausgeber.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }

            KontenAusDatenausgeber.Clear();



            try
            {
                // Sub-accounts are sorted by main account, then by sub-account number. A
                // non-numeric value in either key shows a warning and leaves both lists as they
                // were before sorting.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }



        /// <summary>
        /// Reads buchungen_r.csv into ListeBuchung. Each row becomes one posting against the
        /// clearing account, with amount = debit column − credit column. Rows are dropped when
        /// their account is rejected, is a skip account, or nets to zero.
        /// </summary>
        private void Buchungen_R(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // en-US parsing makes "." the decimal separator for the amounts, whatever the user's
            // regional settings are.
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;



            foreach (string[] row in datenausgeber)
            {
                indx++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Rows whose first column starts with "sn1" (quotes removed, case ignored) are
                    // skipped before any field is read.
                    if (row[0].Replace(@"""", string.Empty).ToLower().StartsWith("sn1"))
                    {
                        continue;
                    }

                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 31 is the account type and column 32 the old account number. Both are
                    // set before Ermitteln_Konto, which uses them to choose and map the account
                    // and may add a sub-account to unterkonto.
                    buchung.TypKonto = row[31].Replace(@"""", string.Empty);
                    buchung.AltKonto = row[32].Replace(@"""", string.Empty);

                    double TryParseValue1;
                    if (double.TryParse(buchung.AltKonto, out TryParseValue1))
                    {
                        buchung.AltKonto = TryParseValue1.ToString();
                    }

                    // The rejection test runs before the skip test. An account that cannot be
                    // mapped therefore lands in the hint list even if it is on the skip list.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }


                    // Skip accounts are compared without leading zeros, so "099001" is found under
                    // the key "99001". Non-numeric numbers are compared as they are.
                    bool SkipKonto = false;

                    double TryParseValue;
                    if (double.TryParse(buchung.AltKonto, out TryParseValue))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //Nullen entfernen
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }


                    // Column 10 is the fiscal month. BuchungsMonat turns it into a calendar date,
                    // which is written as a short date string and parsed back to get calendar
                    // month and year. Both steps use the current culture, so they agree with each
                    // other.
                    buchung.WjMonat = Convert.ToInt32(row[10].Replace(@"""", string.Empty));
                    buchung.BUCHUNGSDATUMTAG  = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr  = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR     = row[17].Replace(@"""", string.Empty);
                    buchung.BELEGDATUM  = row[15].Replace(@"""", string.Empty);
                    // Column 15, the document date, is parsed with the current culture and checked
                    // against the booking date. A date that does not parse throws into the row
                    // error handler.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BU_FREIESFELD3 = row[38].Replace(@"""", string.Empty).TrimEnd();
                    buchung.BUCHUNGSTEXT   = row[3].Replace(@"""", string.Empty);

                    // Column 34 is the debit amount. Any "-" in it, leading or trailing, is
                    // removed and the value is negated, so "12.50-" and "-12.50" both give −12.5.
                    string Betrag_Soll = row[34].Replace(@"""", string.Empty);
                    if (Betrag_Soll.Contains("-"))
                    {
                        buchung.BetragSoll = Convert.ToDouble(Betrag_Soll.Replace("-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        buchung.BetragSoll = Convert.ToDouble(Betrag_Soll, cultureInfo);
                    }

                    string Betrag_Haben = string.Empty;
                    // Rows with 50 fields carry the credit amount in column 48. All other rows use
                    // column 47.
                    if (row.Count() == 50)
                    {
                        Betrag_Haben = row[48].Replace(@"""", string.Empty);
                    }
                    else
                    {
                        Betrag_Haben = row[47].Replace(@"""", string.Empty);
                    }
                    if (Betrag_Haben.Contains("-"))
                    {
                        buchung.BetragHaben = Convert.ToDouble(Betrag_Haben.Replace("-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        buchung.BetragHaben = Convert.ToDouble(Betrag_Haben, cultureInfo);
                    }
                    // For example, debit "250.00" and credit "-30.00" give 250 − (−30) = 280. A
                    // row where debit equals credit nets to 0 and is dropped.
                    buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);


                    if (buchung.BETRAG == 0) continue;
                    buchung.BUCHUNGSSL = "4";



                    // Every posting gets key "4" and the clearing account from faktoren as counter
                    // account. The real counter-side lines appear as their own rows in the file.
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();
        }


        
        /// <summary>
        /// Turns kontoverkehrszahlen_h.csv into general ledger balance rows, one per account.
        /// Column 11 is read as the opening balance and column 10 as the closing balance. A
        /// non-zero opening balance also produces a carry-forward posting, unless
        /// faktoren.Aufbereitung_Buchungssatz is not 0.
        /// </summary>
        private void Salden_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            // The first line is a header and is skipped, so indx here is one less than the file
            // line number.
            foreach (string[] row in datenausgeber.Skip(1))
            {
                indx++;
                Sachkonto sachkonto = new Sachkonto();
                Saldo response = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // The balance is dated at fiscal year end, and the clearing account is
                    // recorded as its counter account.
                    response.BUCHUNGSDATUMTAG  = faktoren.Wj_Ende;
                    response.Gegenkonto         = faktoren.Neu_Skr_VerrechnungsKonto;
                    response.MANDANT            = faktoren.Mandant_Nummer_Neu;
                    response.AltKonto           = row[3].Replace(@"""", string.Empty).TrimStart();

                    double TryParseValue1;
                    if (double.TryParse(response.AltKonto, out TryParseValue1))
                    {
                        response.AltKonto = TryParseValue1.ToString();
                    }

                    // The old number goes through Int64, which drops leading zeros. A non-numeric
                    // number throws into the row error handler. Mapping uses
                    // Konverter_Konto_Kontenplan, and a "main.sub" result keeps only the main
                    // part.
                    response.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(response.AltKonto).ToString(), faktoren.KrWechselAktiv); //Nullen entfernen

                    string[] parts = response.KONTO.Split(new Char[] { '.' });
                    if (parts.Length > 1)
                    {
                        response.KONTO = parts[0];
                    }

                    bool SkipKonto = false;

                    double TryParseValue;
                    if (double.TryParse(response.AltKonto, out TryParseValue))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(response.AltKonto).ToString()); //Nullen entfernen
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(response.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }

                    // The opening balance is split by sign: positive goes to EbSoll, negative goes
                    // as a positive amount to EbHaben.
                    string Betrag_Eb = row[11].Replace(@"""", string.Empty).TrimStart();
                    if (Betrag_Eb.StartsWith("-"))
                    {
                        response.EbSaldo = Convert.ToDouble(Betrag_Eb.Replace("-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        response.EbSaldo = Convert.ToDouble(Betrag_Eb, cultureInfo);
                    }

                    if (response.EbSaldo < 0)
                    {
                        response.EbHaben = response.EbSaldo * -1;
                    }
                    else
                    {
                        response.EbSoll = response.EbSaldo;
                    }

                    // A leading "-" puts column 10 into Haben_Betrag, otherwise it goes into
                    // Soll_Betrag. The year movement is that value minus the opening balance. For
                    // example, EB "100.00" and column 10 "-12.50" give 0 − 12.5 − 100 = −112.5, so
                    // JvkZHaben is 112.5.
                    string Betrag_Soll = row[10].Replace(@"""", string.Empty).TrimStart();
                    double Soll_Betrag = 0.00;
                    double Haben_Betrag = 0.00;
                    double Saldo_Betrag = 0.00;

                    if (Betrag_Soll.StartsWith("-"))
                    {
                        Haben_Betrag = Convert.ToDouble(Betrag_Soll.Replace("-", string.Empty), cultureInfo);
                    }
                    else
                    {
                        Soll_Betrag = Convert.ToDouble(Betrag_Soll, cultureInfo);
                    }
                    Saldo_Betrag = Math.Round(Convert.ToDouble(Soll_Betrag - Haben_Betrag - response.EbSaldo), 2);

                    if (Saldo_Betrag < 0)
                    {
                        response.JvkZHaben = Saldo_Betrag * -1;
                    }
                    else
                    {
                        response.JvkzSoll = Saldo_Betrag;
                    }

                    response.JahrBewegung = Math.Round(response.JvkzSoll - response.JvkZHaben, 2);

                    // SaldoLetzterMonat receives the split year movement and places it by the
                    // period settings in faktoren.
                    response.SaldoLetzterMonat(response.JvkzSoll, response.JvkZHaben, faktoren);

                    // Continuing the example, 100 + 0 − 112.5 = −12.5. EndSaldo therefore always
                    // equals the signed column 10 value, up to rounding.
                    response.EndSaldo = Math.Round((response.EbSaldo + response.JvkzSoll - response.JvkZHaben), 2);

                    // The label comes from the master readers through Dict_Beschriftungen. If the
                    // master data was not read, or has no entry for this number, the label is
                    // empty.
                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(response.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[response.KONTO];
                    }
                    response.BEZEICHNUNG = Beschriftung;

                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(response);

                    // The carry-forward posting is dated at fiscal year start in fiscal month 1.
                    // It has document number "SV", key "7" and the general ledger carry-forward
                    // account as counter account, and its amount is the signed opening balance.
                    if (response.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG  = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr  = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.MANDANT         = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto        = response.AltKonto;
                        buchung.KONTO           = response.KONTO;

                        SkipKonto = false;

                        if (double.TryParse(buchung.AltKonto, out TryParseValue))
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //Nullen entfernen
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(response.AltKonto);
                        }


                        if (SkipKonto)
                        {
                            continue;
                        }


                        buchung.BELEGNR        = "SV";
                        buchung.GEGENKONTO     = faktoren.Neu_Skr_Sv_Sach.ToString();
                        buchung.BUCHUNGSSL     = "7";
                        buchung.BELEGDATUM     = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG         = response.EbSaldo;
                        buchung.BUCHUNGSTEXT   = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    // Same handling as the other readers: "OK" goes on with the next row, anything
                    // else stops reading without sorting.
                    if (response.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();
            // This sort is not inside a try block, so a non-numeric KONTO here raises the
            // exception to the caller.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }



        /// <summary>
        /// Same balance calculation as Salden_Sachkonten for kundenverkehrzahlen_h.csv, filling
        /// ListeSaldenDebitoren. It applies the debtor prefix and the person-account multiplier,
        /// and has no range check and no skip test on the balance row itself.
        /// </summary>
        private void Salden_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            foreach (string[] row in datenausgeber.Skip(1))
            {
                indx++;
                Sachkonto sachkonto = new Sachkonto();
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    saldo.BUCHUNGSDATUMTAG  = faktoren.Wj_Ende;
                    saldo.Gegenkonto        = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldo.MANDANT           = faktoren.Mandant_Nummer_Neu;
                    saldo.AltKonto          = row[3].Replace(@"""", string.Empty).TrimStart();

                    double TryParseValue1;
                    if (double.TryParse(saldo.AltKonto, out TryParseValue1))
                    {
                        saldo.AltKonto = TryParseValue1.ToString();
                    }

                    // The prefix is added after the leading zeros are removed, so "0042" with
                    // prefix 1 gives "142". The prefix must be numeric for the Int64 conversion
                    // below to succeed.
                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        saldo.AltKonto = faktoren.Praefix_Debitor + saldo.AltKonto;
                    }

                    // Person balances are mapped through Konverter_Konto_Kontenplan here, not the
                    // person-account converter used by DebitorenStamm. Continuing the example, a
                    // multiplier of 10 turns a mapped "142" into "1420".
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv); //Nullen entfernen

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        saldo.KONTO = Convert.ToString(Convert.ToInt64(saldo.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    string Betrag_Eb = row[11].Replace(@"""", string.Empty).TrimStart();
                    if (Betrag_Eb.StartsWith("-"))
                    {
                        saldo.EbSaldo = Convert.ToDouble(Betrag_Eb.Replace("-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        saldo.EbSaldo = Convert.ToDouble(Betrag_Eb, cultureInfo);
                    }

                    if (saldo.EbSaldo < 0)
                    {
                        saldo.EbHaben = saldo.EbSaldo * -1;
                    }
                    else
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }


                    string Betrag_Soll = row[10].Replace(@"""", string.Empty).TrimStart();
                    double Soll_Betrag = 0.00;
                    double Haben_Betrag = 0.00;
                    double Saldo_Betrag = 0.00;

                    if (Betrag_Soll.StartsWith("-"))
                    {
                        Haben_Betrag = Convert.ToDouble(Betrag_Soll.Replace("-", string.Empty), cultureInfo);
                    }
                    else
                    {
                        Soll_Betrag = Convert.ToDouble(Betrag_Soll, cultureInfo);
                    }
                    Saldo_Betrag = Math.Round(Convert.ToDouble(Soll_Betrag - Haben_Betrag - saldo.EbSaldo), 2);


                    if (Saldo_Betrag < 0)
                    {
                        saldo.JvkZHaben = Saldo_Betrag * -1;
                    }
                    else
                    {
                        saldo.JvkzSoll = Saldo_Betrag;
                    }

                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben), 2);


                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[saldo.KONTO];
                    }
                    saldo.BEZEICHNUNG = Beschriftung;


                    // Every row is added to the balance list. The skip test below only decides
                    // whether a carry-forward posting is created.
                    thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

                    // Opening-balance postings for debtors use Neu_Skr_Sv_Deb as counter account.
                    // Otherwise they are built exactly as in Salden_Sachkonten.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG  = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr  = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.MANDANT         = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto        = saldo.AltKonto;
                        buchung.KONTO           = saldo.KONTO;

                        bool SkipKonto = false;

                        double TryParseValue;
                        if (double.TryParse(buchung.AltKonto, out TryParseValue))
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //Nullen entfernen
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }


                        if (SkipKonto)
                        {
                            continue;
                        }


                        buchung.BELEGNR        = "SV";
                        buchung.GEGENKONTO     = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchung.BUCHUNGSSL     = "7";
                        buchung.BELEGDATUM     = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG         = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT   = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    if (saldo.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }



        /// <summary>
        /// Mirror of Salden_Debitoren for lieferantenverkehrzahlen_h.csv. It uses Praefix_Kreditor,
        /// fills ListeSaldenKreditoren and uses Neu_Skr_Sv_Kred as counter account for
        /// opening-balance postings.
        /// </summary>
        private void Salden_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> datenausgeber = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int indx = 0;

            foreach (string[] row in datenausgeber.Skip(1))
            {
                indx++;
                Sachkonto sachkonto = new Sachkonto();
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    saldo.BUCHUNGSDATUMTAG  = faktoren.Wj_Ende;
                    saldo.Gegenkonto        = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldo.MANDANT           = faktoren.Mandant_Nummer_Neu;
                    saldo.AltKonto          = row[3].Replace(@"""", string.Empty).TrimStart();

                    double TryParseValue1;
                    if (double.TryParse(saldo.AltKonto, out TryParseValue1))
                    {
                        saldo.AltKonto = TryParseValue1.ToString();
                    }

                    // As with debtors, the prefix is joined as text after leading zeros are
                    // removed, and the combined number must still parse as Int64.
                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        saldo.AltKonto = faktoren.Praefix_Kreditor + saldo.AltKonto;
                    }

                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv); //Nullen entfernen

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        saldo.KONTO = Convert.ToString(Convert.ToInt64(saldo.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    string Betrag_Eb = row[11].Replace(@"""", string.Empty).TrimStart();
                    if (Betrag_Eb.StartsWith("-"))
                    {
                        saldo.EbSaldo = Convert.ToDouble(Betrag_Eb.Replace("-", string.Empty), cultureInfo) * -1;
                    }
                    else
                    {
                        saldo.EbSaldo = Convert.ToDouble(Betrag_Eb, cultureInfo);
                    }

                    if (saldo.EbSaldo < 0)
                    {
                        saldo.EbHaben = saldo.EbSaldo * -1;
                    }
                    else
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }


                    string Betrag_Soll = row[10].Replace(@"""", string.Empty).TrimStart();
                    double Soll_Betrag = 0.00;
                    double Haben_Betrag = 0.00;
                    double Saldo_Betrag = 0.00;

                    if (Betrag_Soll.StartsWith("-"))
                    {
                        Haben_Betrag = Convert.ToDouble(Betrag_Soll.Replace("-", string.Empty), cultureInfo);
                    }
                    else
                    {
                        Soll_Betrag = Convert.ToDouble(Betrag_Soll, cultureInfo);
                    }
                    Saldo_Betrag = Math.Round(Convert.ToDouble(Soll_Betrag - Haben_Betrag - saldo.EbSaldo), 2);


                    if (Saldo_Betrag < 0)
                    {
                        saldo.JvkZHaben = Saldo_Betrag * -1;
                    }
                    else
                    {
                        saldo.JvkzSoll = Saldo_Betrag;
                    }

                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben), 2);


                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[saldo.KONTO];
                    }
                    saldo.BEZEICHNUNG = Beschriftung;


                    thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);

                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG  = faktoren.Wj_Beginn;
                        buchung.WjMonat = 1;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr  = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.MANDANT         = faktoren.Mandant_Nummer_Neu;
                        buchung.AltKonto        = saldo.AltKonto;
                        buchung.KONTO           = saldo.KONTO;

                        bool SkipKonto = false;

                        double TryParseValue;
                        if (double.TryParse(buchung.AltKonto, out TryParseValue))
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //Nullen entfernen
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }


                        if (SkipKonto)
                        {
                            continue;
                        }


                        buchung.BELEGNR        = "SV";
                        // Creditor carry-forward postings differ from the debtor ones only in this
                        // counter account.
                        buchung.GEGENKONTO     = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchung.BUCHUNGSSL     = "7";
                        buchung.BELEGDATUM     = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG         = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT   = "Saldovortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    if (saldo.ErrorResult(ex, indx).ToString() == "OK") continue;
                    else return;
                }
            }

            datenausgeber.Clear();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion



        #region Members

        /// <summary>
        /// The text encoding for every read in this class: kontenstamm_h.csv in
        /// MandantenstammAusWirtschaftsjahr and every PrepareData call. It defaults to UTF-8 and
        /// must be set before the reads to change how non-ASCII labels come out.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;
        #endregion
    }
}
