/*
 * Reads one fiscal year of a semicolon-separated export and turns it into the converter's client
 * master record and its import lists. CanConvert and SetControls decide whether this provider
 * applies. MandantenstammAusWirtschaftsjahr then reads index.xml and kto.asc to fill a
 * Mandantenstamm with name, place, key ledger accounts and account-number lengths. DatenEinlesen
 * drives the conversion: DatenfelderErmitteln maps column names from index.xml to column
 * positions, then Kontenstamm, either Buchungen or Buchungen_Saldenliste, and finally Saldenliste
 * fill one ThirdPartyProvidersImport. The order matters: the column maps must exist before any
 * reader runs, and Saldenliste takes account labels from Dict_Beschriftungen, which Kontenstamm
 * fills.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one export layout. It keeps one piece of state between calls,
    /// Dict_Beschriftungen; everything else travels through the ThirdPartyProvidersImport and
    /// Faktoren objects passed in.
    /// </summary>
    internal class BauSu : IThirdPartyProvider
    {
        /// <summary>
        /// Maps a converted account number (sachkonto.KONTO) to its short label, filled by
        /// Kontenstamm and read by Saldenliste. It is an instance field that is never cleared, so
        /// on a reused instance the first label stored for a number wins.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        #region Interface-Implementierungen
        /// <summary>
        /// Provider compatible to this algorithm
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";
        #region Settings
        #region Parameter provided by Provider-Interface

        /// <summary>
        /// Code page used for every read of kto.asc, buchsa.asc and mowert.asc, both in
        /// MandantenstammAusWirtschaftsjahr and in the PrepareData calls. It defaults to
        /// Windows-1252, and callers may replace it through the setter.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// This is useful for "third Party Files", which only contain the data of one company. The Source-Name is then part of the source-Name
        /// </summary>
        public bool Automatically { get; set; }


        /// <summary>
        /// Settable flag that no code in this class reads; its value is left to whoever uses the
        /// provider interface.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }


        /// <summary>
        /// Fixed answers the host reads through the interface. Controlling is reported as
        /// supported, and Buchungen copies the KOST and KTR columns into the cost fields. Tax keys
        /// are reported as not supported.
        /// </summary>
        public bool Controlling_Verwaltung => true;


        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// The asset-accounting checkbox is offered neither enabled nor checked, because no method
        /// here reads or converts asset data.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;


        public bool chk_Anlagenbuchhaltung_Checked => false;


        /// <summary>
        /// The postings, debtor, creditor, ledger and balance-list checkboxes start enabled and
        /// checked. DatenEinlesen honours the user's final choice through faktoren.Chk_Buchungen,
        /// Chk_Sachkonten and Chk_Saldenlisten.
        /// </summary>
        public bool chk_Buchungen_Enabled => true;

        public bool chk_Buchungen_Checked => true;


        public bool chk_Debitoren_Enabled => true;


        public bool chk_Debitoren_Checked => true;


        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;


        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;


        /// <summary>
        /// The client checkbox is forced checked and cannot be changed, because
        /// MandantenstammAusWirtschaftsjahr always builds a client record.
        /// </summary>
        public bool chk_Mandant_Enabled => false;


        public bool chk_Mandant_Checked => true;


        /// <summary>
        /// Open-item lists are neither offered nor checked; no method in this class reads open
        /// items.
        /// </summary>
        public bool chk_OpListen_Enabled => false;


        public bool chk_OpListen_Checked => false;


        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;


        public bool chk_SaldenListen_Enabled => true;


        public bool chk_SaldenListen_Checked => true;


        /// <summary>
        /// Document preparation is switched off. Free fields are switched on, and Buchungen fills
        /// BU_FREIESFELD1 and BU_FREIESFELD2 with the original counter account.
        /// </summary>
        public bool Dokumente_Aufbereiten=> false;

        public bool FreieFelder => true;

        public bool skipKonten_Standard => true;

        /// <summary>
        /// The only settable UI flag in this group; it starts true.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;


        /// <summary>
        /// Account-number prefixes are disabled as a group. Both prefix checkboxes report unchecked
        /// and disabled, so the prefix values below are never offered to the user.
        /// </summary>
        public bool Praefix_Freischalten => false;


        public bool Praefix_Chk_Ersetzen_Checked => false;


        public bool Praefix_Chk_Voranstellen_Checked => false;


        public bool Praefix_Chk_Ersetzen_Enabled => false;


        public bool Praefix_Chk_Voranstellen_Enabled => false;


        /// <summary>
        /// Both prefix values are fixed at 0 to match the disabled prefix controls above.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 0;


        public int Praefix_Txt_Kreditoren_Value => 0;


        /// <summary>
        /// Without an override in this class, ToString returns the namespace-qualified type name.
        /// Callers take Split('.').Last() of it; for example "A.B.BauSu" becomes "BauSu", the name
        /// stored in mandantenstamm.Provider.
        /// </summary>
        public string NameDerKlasse => ToString();

        #endregion



        /// <summary>
        /// Function To check if this algorithm can work with information, which the System is providing
        /// </summary>
        /// <returns> true when Conversation is possible</returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The four file names that must all be present for this provider to claim the export.
            // They are compared in lower case against the bare file name.
            string pathKtoAsc = "kto.asc";
            string pathBuVerAsc = "buchsa.asc";
            string pathSalAsc = "mowert.asc";
            string pathIndex = "index.xml";
            bool kontenFound = false;
            bool buchungenFound = false;
            bool saldenlisteFound = false;
            bool indexFound = false;

            // Only the file name part of each path counts, lowered, so "C:\x\KTO.ASC" sets
            // kontenFound. The directory does not matter, and files may sit in different folders.
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo info = new FileInfo(item);
                if (info.Name.ToLower().Equals(pathBuVerAsc)) buchungenFound = true;
                if (info.Name.ToLower().Equals(pathKtoAsc)) kontenFound = true;
                if (info.Name.ToLower().Equals(pathSalAsc)) saldenlisteFound = true;
                if (info.Name.ToLower().Equals(pathIndex)) indexFound = true;
            }

            // Returns false if any one of the four files is missing, for example an export with
            // postings but no index.xml. Extra files are ignored.
            return buchungenFound && kontenFound && saldenlisteFound && indexFound;
        }

        /// <summary>
        /// The list of provider names this class answers to. SetControls compares against it, so
        /// adding a name here makes SetControls accept it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "BauSu" };
        }

        /// <summary>
        /// Function To Set Control-Elements as programmed/needed - when no special provision has to
        /// be done, this returns true
        /// </summary>
        /// <returns>Returns false, when the client has constraints the algorithm must deal with</returns>
        public bool SetControls(string ProviderName)
        {
            // Returns true only when ProviderName equals an entry of EmbeddedProvider exactly, so
            // the comparison is case-sensitive: "bausu" gives false. The loop stops at the first
            // match.
            bool result = false;

            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds the client master record for one fiscal-year folder. With manual detection, a
        /// failed check may return early with an empty client number. Otherwise the method rejects
        /// folders holding more than one index.xml, reads name and place from index.xml, and finds
        /// key ledger accounts and account lengths in kto.asc. A correction file dtb_mandant2.csv
        /// is applied last. The faktoren argument is replaced by a new Faktoren inside, so the
        /// caller's instance is not changed. The returned list always has exactly one entry.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> list_Mandantenstamm = new List<Mandantenstamm>();
            FileInfo Info;

            // Helper for the manual detection check and its error dialog.
            Analyse analyseprovider = new Analyse();

            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Only the exact string "manuell" triggers the manual check, which sets
            // mandantenstamm.Result. Any other value, including null, counts as automatic and
            // passes directly.
            if (ErkennungArt == "manuell")
            {
                analyseprovider.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // A failed manual check returns early only when the error dialog answers "OK". For any
            // other answer control falls through to the correction-file step below, and the record
            // is returned without the index and account analysis.
            if (!mandantenstamm.Result)
            {
                string Result = analyseprovider.ErrorResult(ProviderName).ToString();

                if (Result == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    list_Mandantenstamm.Add(mandantenstamm);
                    return list_Mandantenstamm;
                }
            }
            else
            {
                // Counts index.xml files anywhere below PathZeitraum. Each fiscal year carries its
                // own index, so more than one means the folder holds several years.
                List<string> list_Anzahl_Jahre = new List<string>();
                list_Anzahl_Jahre = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

                // With two or more years the record is returned with Result false and an empty
                // client number, after Error_AnzahlJahre_Result has reported the count under the
                // short provider name.
                if (list_Anzahl_Jahre.Count > 1)
                {
                    string Result = mandantenstamm.Error_AnzahlJahre_Result(list_Anzahl_Jahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    list_Anzahl_Jahre.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    list_Mandantenstamm.Add(mandantenstamm);
                    return list_Mandantenstamm;
                }


                // A fresh Faktoren pointing at PathZeitraum, and a throwaway import object, let
                // DatenfelderErmitteln run here. Through its message boxes it reports a missing or
                // unreadable index.xml to the user before conversion starts.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                // Exactly one index.xml remains at this point, so the loop body runs once, and its
                // directory becomes PathOriginalFibu.
                foreach (var fullname in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                {
                    Info = new FileInfo(fullname);
                    string myDirectory = Info.Directory.Name;

                    List<string> list_nodeStrings = new List<string>();

                    XmlDocument XmlDoc = new XmlDocument();
                    XmlDoc.Load(Info.FullName);

                    // Each DataSupplier element supplies the client's name and location.
                    XmlNodeList XmlHeaderList = XmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int k = 0; k < XmlHeaderList.Count; k++)
                    {
                        // Removing every "/" turns closing tags into opening-tag text. For example
                        // "<Name>X</Name><Location>Y</Location>" becomes
                        // "<Name>X<Name><Location>Y<Location>". Any slash inside the values is
                        // removed as well.
                        list_nodeStrings.Add(XmlHeaderList[k].InnerXml.Replace("/", ""));
                    }

                    for (int k = 0; k < list_nodeStrings.Count; k++)
                    {
                        string[] NameStrings = { "<Name>", "<Location>", "<Comment>" };
                        // Splitting the text above on the three tag strings gives "", "X", "",
                        // "Y", "", and so on, so index 1 holds the name and index 3 the location.
                        // This holds as long as Location directly follows Name.
                        string[] nodeStrings = list_nodeStrings[k].Split(NameStrings, StringSplitOptions.None);
                        // InnerXml keeps "&" escaped as "&amp;", which is replaced by the word
                        // "und" before the name is stored.
                        string stammdaten_Liste_Name = nodeStrings[1].Replace("&amp;", "und");
                        string stammdaten_Liste_Ort = nodeStrings[3];

                        // The name fills both Name1 and Kurzbezeichnung. With several DataSupplier
                        // elements the last one wins, because every pass overwrites the same
                        // record.
                        mandantenstamm.Name1 = stammdaten_Liste_Name;
                        mandantenstamm.Kurzbezeichnung = stammdaten_Liste_Name;
                        mandantenstamm.Ort = stammdaten_Liste_Ort;
                        mandantenstamm.PathOriginalFibu = Info.DirectoryName;
                        // The short provider name, "BauSu", from the last segment of the type
                        // name.
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;

                    }
                }

                // Any exception in this block, such as a short row or a non-numeric account
                // number, is caught below without a message. The record is then returned as not
                // valid with an empty client number, and the correction file is not applied.
                try
                {
                    List<string> list_strKonto_File = new List<string>();
                    List<string> list_strKonto_Liste = new List<string>();
                    List<int> list_Konto_Test = new List<int>();
                    List<int> list_KontoLaenge = new List<int>();
                    List<int> list_KontoLaengeNeu = new List<int>();

                    // Only the first kto.asc found is read. The list is cleared at the end of the
                    // block.
                    list_strKonto_File = Directory.EnumerateFiles(PathZeitraum, "kto.asc".ToLower(), SearchOption.AllDirectories).ToList();


                    if (list_strKonto_File.Count > 0)
                    {
                        // Column layout of kto.asc as used here: column 0 holds the account
                        // number, column 1 the type ("s" for a ledger account), and column 2 the
                        // description.
                        int Spalte = 2;
                        int Sachkontoart = 0;
                        string strKonto_Bank = string.Empty;
                        string strKonto_DerivaateForderungen = string.Empty;
                        string strKonto_Diberse = string.Empty;
                        string strKonto_Kasse = string.Empty;
                        string strKonto_SachkontenartEDV = string.Empty;
                        string strKonto_Schulden = string.Empty;
                        string strKonto_Verbindlichkeiten = string.Empty;

                        // All rows are read as text lines and split again per search below. Quotes
                        // are stripped from every field before it is compared.
                        list_strKonto_Liste = File.ReadAllLines(list_strKonto_File[0], encoding).ToList();
                        // Looks for the first ledger row whose description starts with "bank" and
                        // takes its account number. Parsing through Int64 drops leading zeros, so
                        // "01200" becomes "1200". When no row matches, the value stays empty.
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                strKonto_Bank = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_Bank = System.Convert.ToString(Convert.ToInt64(strKonto_Bank));
                                break;
                            }

                        }

                        // The same first-match search runs six more times, each for a different
                        // description prefix. A missing match leaves that value empty, and a
                        // non-numeric account number in a matching row ends the whole block
                        // through the catch.
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                            {
                                strKonto_DerivaateForderungen = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_DerivaateForderungen = System.Convert.ToString(Convert.ToInt64(strKonto_DerivaateForderungen));
                                break;
                            }

                        }

                        // First ledger row whose description starts with "geldtransit".
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                strKonto_Diberse = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_Diberse = System.Convert.ToString(Convert.ToInt64(strKonto_Diberse));
                                break;
                            }

                        }

                        // First ledger row whose description starts with "kasse".
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                strKonto_Kasse = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_Kasse = System.Convert.ToString(Convert.ToInt64(strKonto_Kasse));
                                break;
                            }

                        }

                        // First ledger row whose description starts with "edv".
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                strKonto_SachkontenartEDV = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_SachkontenartEDV = System.Convert.ToString(Convert.ToInt64(strKonto_SachkontenartEDV));
                                break;
                            }

                        }

                        // First ledger row whose description starts with "saldenvorträge,
                        // sachkonten".
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                strKonto_Schulden = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_Schulden = System.Convert.ToString(Convert.ToInt64(strKonto_Schulden));
                                break;
                            }

                        }

                        // First ledger row whose description starts with "verbindlichkeiten aus
                        // lieferungen und leistungen".
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" &
                                list_strKonto_Liste[i].Split(';').ElementAt(Spalte).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {
                                strKonto_Verbindlichkeiten = list_strKonto_Liste[i].Split(';').ElementAt(Sachkontoart).Replace("\"", string.Empty);
                                strKonto_Verbindlichkeiten = System.Convert.ToString(Convert.ToInt64(strKonto_Verbindlichkeiten));
                                break;
                            }

                        }



                        // Hands the seven found account numbers, some possibly empty, to the
                        // record's own SkrParameter.
                        mandantenstamm.SkrParameter(mandantenstamm, strKonto_Bank, strKonto_DerivaateForderungen, strKonto_Diberse, strKonto_Kasse, strKonto_SachkontenartEDV, strKonto_Schulden, strKonto_Verbindlichkeiten);
                        // Marks the ledger account length as detected from the data and not
                        // entered by hand.
                        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";

                    }


                    // Collects the length of every non-ledger account number (every row whose type
                    // is not "s") to derive the person-account length.
                    if (list_strKonto_Liste.Count > 0)
                    {
                        for (int i = 0; i < list_strKonto_Liste.Count; i++)
                        {
                            if (list_strKonto_Liste[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() != "s")
                            {
                                string strKto_Nr = list_strKonto_Liste[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double Validation;
                                // Normalising through double drops leading zeros before the length
                                // is taken. For example "0010001" parses to 10001, so the length
                                // counts as 5 and not 7.
                                if (Double.TryParse(strKto_Nr, out Validation))
                                {
                                    strKto_Nr = Validation.ToString();
                                }

                                list_KontoLaenge.Add(strKto_Nr.Length);
                            }
                        }
                    }

                    // Personen_Laengen works on the collected lengths together with two empty
                    // helper lists, and reports a conflict through mandantenstamm.Result.
                    mandantenstamm.Personen_Laengen(mandantenstamm, list_Konto_Test, list_KontoLaengeNeu, list_KontoLaenge);
                    // When the length analysis fails, the record returns at once with an empty
                    // client number, and the correction file is not applied.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        list_Mandantenstamm.Add(mandantenstamm);
                        return list_Mandantenstamm;
                    }
                    else
                    {
                        // The person-account length is marked as detected only when the analysis
                        // produced a value.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten)) mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    list_KontoLaenge.Clear();
                    list_strKonto_File.Clear();
                    list_strKonto_Liste.Clear();
                }
                catch (Exception)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    list_Mandantenstamm.Add(mandantenstamm);
                    return list_Mandantenstamm;
                }


            }

            // An optional correction file dtb_mandant2.csv anywhere below the folder overrides the
            // detected master data. The exact-case pattern is matched case-insensitively by
            // Windows file search.
            List<string> List_Path_Stammdatenkorrektur = new List<string>();
            List_Path_Stammdatenkorrektur = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (List_Path_Stammdatenkorrektur.Count > 0)
            {
                // Applied after detection so that stored corrections win over values read from the
                // export.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, List_Path_Stammdatenkorrektur);
            }


            // The single record is returned whatever happened above, unless an earlier branch
            // already returned.
            list_Mandantenstamm.Add(mandantenstamm);
            return list_Mandantenstamm;
        }

        #endregion

        #region Toolbox conversion process
        /// <summary>
        /// Fills the three column maps (column name to position) for kto.asc, buchsa.asc and
        /// mowert.asc from the index.xml next to the first buchsa.asc found. The readers depend on
        /// these maps: a name missing from a map means that column is not read at all. The
        /// Analysedatei argument is not consulted, because the file name is fixed to "index.xml".
        /// With no buchsa.asc under Path_Import the method returns silently, leaving all three maps
        /// empty.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The maps are replaced and not merged, so running this again drops positions from a
            // previous index.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string indexFile = "index.xml";
            List<string> list_DateiliesteBuchsa = new List<string>();
            list_DateiliesteBuchsa = Directory.EnumerateFiles(faktoren.Path_Import, "buchsa.asc".ToLower(), SearchOption.AllDirectories).ToList();
            if (list_DateiliesteBuchsa.Count > 0)
            {

                // DirectoryInfo on a file path, followed by Parent, yields the folder that
                // contains buchsa.asc, where index.xml must sit.
                DirectoryInfo myYearDirectory = new DirectoryInfo(list_DateiliesteBuchsa.First());
                myYearDirectory = myYearDirectory.Parent;

                if (File.Exists(Path.Combine(myYearDirectory.FullName, indexFile)))
                {
                    XmlDocument xmlIndexDoc = new XmlDocument();

                    try
                    {
                        xmlIndexDoc.Load(Path.Combine(myYearDirectory.FullName, indexFile));
                        // Each Media/Table entry describes one data file. Its URL names the file,
                        // and its VariableLength children list the columns in file order.
                        foreach (XmlNode table in xmlIndexDoc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // Matches the table for kto.asc by lowered URL. A table without a URL
                            // element makes InnerText throw, which ends the whole index parse
                            // through the outer catch and its message box.
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kto.asc"))
                            {
                                // Column positions are counted over the VariableLength children.
                                // This layout is shared by all three blocks.
                                XmlNode xmlVariableNode = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    // i counts only children that have a Name. A child without one
                                    // hits continue before i++, so it takes no column position.
                                    foreach (XmlNode child in xmlVariableNode.ChildNodes)
                                    {
                                        Datenfeld myField = new Datenfeld();
                                        try
                                        {
                                            myField.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        // For a repeated column name the first position is kept,
                                        // but i still advances. For example Name A, B, A gives A:0
                                        // and B:1, and the next column gets 3.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(myField.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(myField.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A table without VariableLength throws on ChildNodes here,
                                    // and continue moves on to the next table, leaving this map as
                                    // far as it got.
                                    continue;
                                }
                            }

                            // The same position mapping for buchsa.asc, filling Dict_Buchungen.
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("buchsa.asc"))
                            {
                                XmlNode xmlVariableNode = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode child in xmlVariableNode.ChildNodes)
                                    {
                                        Datenfeld myField = new Datenfeld();
                                        try
                                        {
                                            myField.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }


                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(myField.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(myField.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // The same position mapping for mowert.asc, filling Dict_Saldenliste.
                            // A failure here is swallowed silently instead of skipping to the next
                            // table.
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("mowert.asc"))
                            {
                                XmlNode xmlVariableNode = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode child in xmlVariableNode.ChildNodes)
                                    {
                                        Datenfeld myField = new Datenfeld();
                                        try
                                        {
                                            myField.Feld = child.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(myField.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(myField.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        // A missing, malformed or structurally unexpected index.xml ends the
                        // method with an error dialog. All maps are emptied, so the caller stops
                        // the conversion.
                        thirdPartyProvidersImport.Dict_Sachkonten.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                        MessageBox.Show(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                else
                {
                    // buchsa.asc exists but has no index.xml beside it, so no column positions can
                    // be known and all maps stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                list_DateiliesteBuchsa.Clear();
            }
        }

        /// <summary>
        /// Runs one conversion into thirdPartyProvidersImport. It picks the data files the user
        /// selected, builds the column maps, registers skip accounts, then calls the readers in a
        /// fixed order. kontenrahmen_Neu is accepted but not used here.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo Info;

            string fileName_Kto = string.Empty;
            string fileName_Buchsa = string.Empty;
            string fileName_Saldenliste = string.Empty;

            // Searches all *.asc files below the import path. If a name occurs in several folders,
            // the last one enumerated wins. A file whose checkbox is off leaves its path empty, so
            // its reader is skipped.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.asc", SearchOption.AllDirectories))
            {
                Info = new FileInfo(item);
                string filename = Info.Name.ToLower();
                if (filename.Equals("kto.asc"))
                {
                    if (faktoren.Chk_Sachkonten) fileName_Kto = Info.FullName;
                    continue;
                }
                else if (filename.Equals("buchsa.asc"))
                {
                    if (faktoren.Chk_Buchungen) fileName_Buchsa = Info.FullName;
                    continue;
                }
                else if (filename.Equals("mowert.asc"))
                {
                    if (faktoren.Chk_Saldenlisten) fileName_Saldenliste = Info.FullName;
                    continue;
                }
            }

            //Indexabhängige Felder werden ermittelt
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
            if (thirdPartyProvidersImport.Dict_Sachkonten.Count == 0 && thirdPartyProvidersImport.Dict_Buchungen.Count == 0 && thirdPartyProvidersImport.Dict_Saldenliste.Count == 0)
            {
                return;
            }



            // Registers fixed old account numbers in kontenrahmen_Alt.dictSkipkonten before any
            // reader calls SkipKonto_Check. Each ContainsKey guard keeps Dictionary.Add from
            // throwing on a key that is already present.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9000"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9000", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9008"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9008", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9009"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9009", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9870"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9870", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9875"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9875", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9876"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9876", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9877"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9877", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9970"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9970", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9971"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9971", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9972"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9972", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9973"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9973", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9974"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9974", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9975"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9975", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9976"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9976", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9977"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9977", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9978"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("99789976", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9900"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9900", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9908"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9908", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9909"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9909", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9878"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9878", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9879"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9879", 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9978"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9978", 0);
            }

            //Stammdaten
            if (!string.IsNullOrEmpty(fileName_Kto)) Kontenstamm(fileName_Kto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);


            // Aufbereitung_Buchungssatz selects the posting source: 0 reads the individual
            // postings from buchsa.asc, 1 builds monthly summary postings from the balance list.
            // Any other value creates no postings at all.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(fileName_Buchsa)) Buchungen(fileName_Buchsa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // In mode 1 the opening-balance postings come from Buchungen_Saldenliste.
                // Saldenliste creates its own only in mode 0, so they are not doubled.
                if (!string.IsNullOrEmpty(fileName_Saldenliste)) Buchungen_Saldenliste(fileName_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The balance list is read in both modes, because the balance lists and, in mode 0,
            // the opening postings come from it. A missing file, or an unchecked balance-list
            // option, only shows an error dialog.
            if (!string.IsNullOrEmpty(fileName_Saldenliste)) Saldenliste(fileName_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            else MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        #endregion
        /// <summary>
        /// Reads kto.asc into ledger accounts, sub-accounts, debtors and creditors, and records
        /// labels in Dict_Beschriftungen for Saldenliste. A row is dropped when its number cannot
        /// be converted, its label mentions "kontenklasse", or a person account has no label. A
        /// failing row opens ErrorResult, which either continues or ends the method. All four lists
        /// are sorted by numeric account at the end, which requires every stored KONTO to parse as
        /// Int64.
        /// </summary>
        private void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns each line already split on ";", so csvData[index] addresses the
            // column found through Dict_Sachkonten.
            List<string[]> list_lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // One-based row counter, passed to ErrorResult so the dialog can name the failing row.
            int StammdatenZeile = 0;
            foreach (string[] csvData in list_lines)
            {
                StammdatenZeile++;
                // Fresh objects per row. The Sachkonto also serves as scratch space for person
                // accounts, whose fields are copied over below.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                int index = 0;
                try
                {
                    // Master records are dated at the start of the fiscal year and carry the new
                    // client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    string text_Sachkonto = string.Empty;

                    // Without a KTO_NR column, KONTO stays unset and later steps of the row fail
                    // into the catch.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KTO_NR", out index))
                    {
                        sachkonto.AltKonto = csvData[index].Replace("\"", "");
                        double Validation;
                        // Strips leading zeros, so "00400" becomes "400" before the chart mapping.
                        if (Double.TryParse(sachkonto.AltKonto, out Validation))
                        {
                            sachkonto.AltKonto = Validation.ToString();
                        }
                        // Maps the old number through the old chart, taking the chart-change flag
                        // into account. The result must be numeric for the row to be kept.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double Validation_Alt_Konto;
                        // A non-numeric mapped number means the account could not be converted.
                        // Without a chart change the account is listed as rejected so the user is
                        // told; with a chart change it is dropped without a note.
                        if (!Double.TryParse(sachkonto.KONTO, out Validation_Alt_Konto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {continue;}
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZ", out index))
                    {
                        sachkonto.KURZBEZ = csvData[index].Replace("\"", "");
                        // Rows whose label contains "kontenklasse" are skipped entirely, before
                        // anything is stored for them.
                        if (sachkonto.KURZBEZ.ToLower().Contains("kontenklasse"))
                        {
                            continue;
                        }
                        sachkonto.BEZEICHNUNG = csvData[index].Replace("\"", "");
                        // A dot in the mapped number marks a sub-account. For example "4400.1"
                        // becomes main account "4400" with sub-account "1", which takes over the
                        // label. The main record's labels are then cleared.
                        string[] Konto = sachkonto.KONTO.Split(new char[] { '.' });
                        if (Konto.Length > 1)
                        {
                            sachkonto.KONTO = Konto[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Konto[1], sachkonto.BEZEICHNUNG, Konto[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                    }

                    // TYP decides the kind of account: "s" means ledger account, anything else,
                    // including an empty value when the column is absent, means person account.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("TYP", out index))
                    {
                        text_Sachkonto = csvData[index].Replace("\"", String.Empty);
                    }

                    // Stores the label under the mapped number before the kind is known, so person
                    // accounts get labels as well. A cleared sub-account label is stored as empty
                    // when that number is seen first.
                    if(!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);
                    }
                     

                    if (text_Sachkonto.ToLower().Equals("s"))
                    {
                        // The ledger number is extended to the target length before the account is
                        // listed.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        // Only an Unterkonto that UnterkontoSachkontoErmitteln marked with "UK" is
                        // added as a sub-account.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }


                    }
                    else
                    {
                        // Person accounts reuse the date, client, numbers and labels already
                        // worked out on the Sachkonto.
                        personenkonto.BUCHUNGSDATUMTAG = sachkonto.BUCHUNGSDATUMTAG;
                        personenkonto.MANDANT = sachkonto.MANDANT;


                        personenkonto.AltKonto = sachkonto.AltKonto;
                        personenkonto.KONTO = sachkonto.KONTO;

                        double Validation;

                        // The multiplier widens person numbers. For example 10001 times 10 gives
                        // 100010. A value of 1 or less leaves the number as it is.
                        if (Double.TryParse(personenkonto.KONTO, out Validation))
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = System.Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The widened number must lie between the lowest debtor number and the
                            // highest creditor number of the new chart.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Out of range: the user either accepts, and the account is listed
                                // as a hint and skipped, or cancels, which ends the whole method
                                // without sorting the lists.
                                DialogResult selected = personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten");

                                if (selected == DialogResult.OK)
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

                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        // Person accounts without a label are skipped, which includes sub-accounts
                        // whose labels were cleared above.
                        if (string.IsNullOrEmpty(personenkonto.BEZEICHNUNG))
                        {
                            continue;
                        }

                        // Anything above the highest debtor number counts as a creditor;
                        // everything from there down counts as a debtor.
                        if (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        }
                        else
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        }
                    }

                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception with the row number. "OK" skips only this
                    // row, while any other answer stops reading and leaves the lists unsorted.
                    string Result = sachkonto.ErrorResult(ex, StammdatenZeile).ToString();
                    if (Result == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }

                }

            }

            list_lines.Clear();

            // Sorted by numeric account so the output lists run in account order. This runs only
            // after a complete pass.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads buchsa.asc into postings. Each kept row is booked against the clearing account
        /// Neu_Skr_VerrechnungsKonto, with the original counter account kept in the free fields. A
        /// row is dropped when it has no account, the account is on the skip list or rejected, its
        /// period is 0, or its amount is 0. A failing row goes through ErrorResult, which either
        /// skips it or ends the method.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> list_lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int BuchungssatzZeile = 0;

            foreach (string[] csvData in list_lines)
            {
                BuchungssatzZeile++;

                int index = 0;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The posting's own account comes from the KONTO column. Without that column
                    // in the index, every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out index))
                    {
                        buchung.AltKonto = csvData[index].Replace("\"", "");

                        if (string.IsNullOrEmpty(buchung.AltKonto))
                        {
                            continue;
                        }


                        double Validation;
                        // Leading zeros are removed, so "001600" becomes "1600".
                        if (Double.TryParse(buchung.AltKonto, out Validation))
                        {
                            buchung.AltKonto = Validation.ToString();
                        }

                        bool skip;
                        // The skip test receives the Int64 form of a numeric account and the raw
                        // text otherwise.
                        if (Double.TryParse(buchung.AltKonto, out Validation))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (skip)
                        {
                            continue;
                        }

                        // Ermitteln_Konto maps the old account into the new chart and may set
                        // Abgelehnt. Rejected postings are collected for the user's note list and
                        // are not imported.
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

                    // KTO_NR carries the original counter account. It is kept as text in
                    // BU_FREIESFELD1 and, when present, as a converted number in BU_FREIESFELD2,
                    // because GEGENKONTO itself becomes the clearing account.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTO_NR", out index))
                    {
                        buchung.AltGegenkonto = csvData[index].Replace("\"", "");
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        if (!string.IsNullOrEmpty(buchung.BU_FREIESFELD1))
                        {
                            buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        }

                    }

                    // The period value has six characters, with the fiscal month in the last two.
                    // For example a value ending in "07" gives month 7. Values of other lengths
                    // are converted unchanged.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHSA_PERIODE", out index))
                    {
                        string Wj_Monat = csvData[index].Replace("\"", String.Empty);
                        if (Wj_Monat.Length == 6)
                        {
                            Wj_Monat = Wj_Monat.Substring(4, Wj_Monat.Length - 4);
                        }

                        buchung.WjMonat = Convert.ToInt32(Wj_Monat);

                        // Period 0 rows are skipped. Opening balances come from the balance list
                        // instead.
                        if (buchung.WjMonat == 0)
                        {
                            continue;
                        }


                        // BuchungsMonat turns the fiscal month into a date. Month and year are
                        // read back by parsing its short-date text under the current culture.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();


                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGDATUM", out index))
                    {
                        // The receipt date needs at least eight characters, arranged year, month,
                        // day. They are regrouped as day.month.year; a shorter value throws into
                        // the row's catch.
                        string myYear = csvData[index].Replace("\"", "").Substring(0, 4);
                        string myMonth = csvData[index].Replace("\"", "").Substring(4, 2);
                        string myDay = csvData[index].Replace("\"", "").Substring(6, 2);
                        buchung.BELEGDATUM = myDay + "." + myMonth + "." + myYear;
                        // Checks the receipt date against the booking date already set from the
                        // period, so the period column has to be read first.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG", out index))
                    {
                        buchung.BELEGNR = csvData[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EXTBELEGNR", out index))
                    {
                        buchung.BELEGNR2 = csvData[index].Replace("\"", "");
                    }
                    // SH is read before BETRAG because the sign is applied there. An "h", in
                    // either case, makes the amount negative.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out index))
                    {
                        buchung.BetragVorzeichen = csvData[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out index))
                    {
                        buchung.BETRAG = Convert.ToDouble(csvData[index].Replace("\"", ""));

                        // Zero amounts are dropped before the sign is applied.
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }

                        if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                        }

                        // The split follows the signed amount. For example 150 with SH "H" becomes
                        // -150 and lands in BetragHaben as -150, while positive amounts land in
                        // BetragSoll.
                        if (buchung.BETRAG < 0)
                        {
                            buchung.BetragHaben = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BetragSoll = buchung.BETRAG;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("TEXT", out index))
                    {
                        // Semicolons inside the text become hyphens, so none survives in the
                        // posting text.
                        buchung.BUCHUNGSTEXT = csvData[index].Replace("\"", "").Replace(";", "-");
                    }

                    // The cost centre from KOST goes into both KOST1 and GKOST1. If
                    // kontenrahmen_Alt.Dict_Kost1 maps it, both take the mapped value.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KOST", out index))
                    {
                        buchung.KOST1 = csvData[index].Replace("\"", "");
                        buchung.GKOST1 = csvData[index].Replace("\"", "");

                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                        {
                            buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                            buchung.GKOST1 = buchung.KOST1;
                        }
                    }

                    // The cost object from KTR follows the same pattern with KOST2, GKOST2 and
                    // Dict_Kost2.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTR", out index))
                    {
                        buchung.KOST2 = csvData[index].Replace("\"", "");
                        buchung.GKOST2 = csvData[index].Replace("\"", "");

                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                        {
                            buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                            buchung.GKOST2 = buchung.KOST2;
                        }
                    }

                    // Every imported posting is written with BUCHUNGSSL "4", and its counter
                    // account is the configured clearing account.
                    buchung.BUCHUNGSSL = "4";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // "OK" from the error dialog skips the failing row. Any other answer ends the
                    // import of postings, keeping the rows already added.
                    string Result = buchung.ErrorResult(ex, BuchungssatzZeile).ToString();

                    if (Result == "OK") { continue; }
                    else
                    {
                        return;
                    }


                }

            }

            list_lines.Clear();
        }

        /// <summary>
        /// Builds postings from mowert.asc instead of buchsa.asc. For each account it posts the
        /// opening balance against the opening counter account for its range, then one posting per
        /// non-zero monthly Soll or Haben value against the clearing account. Months 13 and 14 are
        /// folded into month 12. Accounts that map to any of the three opening counter accounts get
        /// no postings. The same file is scanned once for each distinct account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Distinct old account numbers from the file, used as a set; the value is always 0.
            Dictionary<int, int> Dict_KontenListe = new Dictionary<int, int>();

            List<string[]> list_lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int SaldenlisteBLock = 0;

            foreach (var item in list_lines)
            {
                int Validation;
                // PrepareData already split the row, so the first field is the account number.
                // Rows whose first field is not an Int32, such as a header row, contribute no
                // account.
                if (Int32.TryParse(item.First().Split(';').ElementAt(0), out Validation))
                {
                    if (!Dict_KontenListe.ContainsKey(Validation))
                    {
                        Dict_KontenListe.Add(Validation, 0);
                    }
                }
            }

            // One pass per account. A new Saldo collects that account's twelve months and its
            // opening balance.
            foreach (KeyValuePair<int, int> kvp in Dict_KontenListe)
            {
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // VorzeichenSaldo is never changed here, so every posting generated below gets
                // BUCHUNGSKREIS 0.
                int VorzeichenSaldo = 0;
                string KONTO = string.Empty;
                string konto = string.Empty;
                string u_Konto = string.Empty;

                SaldenlisteBLock++;

                // The dictionary key is an int, so the normalising step that follows changes
                // nothing; it is kept in line with the other readers.
                buchung.AltKonto = kvp.Key.ToString();

                double Validation;
                if (Double.TryParse(buchung.AltKonto, out Validation))
                {
                    buchung.AltKonto = Validation.ToString();
                }

                // The skip test receives the Int64 form of the number, as in Buchungen.
                bool skip;
                if (Double.TryParse(buchung.AltKonto, out Validation))
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                }
                else
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                }


                if (!skip)
                {
                    // Ermitteln_Konto gives the new account and may set Abgelehnt and
                    // UKONTO_KONTO.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    // Rejected accounts are reported and produce no postings.
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                    }
                    else
                    {
                        // Old number, new number and sub-account are kept aside, because each
                        // posting below is a new Buchung that copies them.
                        KONTO = buchung.AltKonto;
                        konto = buchung.KONTO;
                        u_Konto = buchung.UKONTO_KONTO;

                        // Accounts that map to the debtor, creditor or ledger opening counter
                        // account are left out, so no posting ends up booked against itself.
                        if (buchung.KONTO != faktoren.Neu_Skr_Sv_Deb.ToString())
                        {
                            if (buchung.KONTO != faktoren.Neu_Skr_Sv_Kred.ToString())
                            {
                                if (buchung.KONTO != faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    // Full scan of the balance rows for each account. Every row of
                                    // the file is read again for every account.
                                    foreach (var item in list_lines)
                                    {
                                        Int32 altKonto_Int = 0;
                                        int Laufzeit_j_n = 0;
                                        int Validation_Int;



                                        // A row whose account field is not an Int32 keeps
                                        // altKonto_Int at 0 and so matches no account other than
                                        // 0.
                                        if (Int32.TryParse(item[0], out Validation_Int))
                                        {
                                            altKonto_Int = Validation_Int;
                                        }

                                        // The period sits at positions 4–5 of the second field;
                                        // for example a value ending "05" gives month 5. The field
                                        // needs at least six characters, because Substring throws
                                        // otherwise and no handler in this method catches it.
                                        if (Int32.TryParse(item[1].Substring(4, 2), out Validation_Int))
                                        {
                                            Laufzeit_j_n = Validation_Int;
                                        }

                                        // Only rows of the current account fill the Saldo. A later
                                        // row for the same period overwrites an earlier one.
                                        if (altKonto_Int == Convert.ToInt32(buchung.AltKonto))
                                        {

                                            // Period 0 holds the opening balance in column 5,
                                            // signed. Columns 3 and 4 of the monthly rows hold the
                                            // Soll and Haben values.
                                            if (Laufzeit_j_n == 0) //'AB-Werte
                                            {
                                                // The opening balance is split by sign: -200 gives
                                                // EbHaben 200, while +200 gives EbSoll 200. The
                                                // signed value is kept in EbSaldo.
                                                saldo.EbSaldo = Convert.ToDouble(item[5]);

                                                if (saldo.EbSaldo < 0)
                                                {
                                                    saldo.EbHaben = saldo.EbSaldo * (-1);
                                                }
                                                else
                                                {
                                                    saldo.EbSoll = saldo.EbSaldo;
                                                }
                                            }
                                            // Periods 1 to 12 fill the month pairs of the Saldo.
                                            if (Laufzeit_j_n == 1) //'Monat 01
                                            {
                                                saldo.Soll01 = Convert.ToDouble(item[3]);
                                                saldo.Haben01 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 2) //'Monat 02
                                            {
                                                saldo.Soll02 = Convert.ToDouble(item[3]);
                                                saldo.Haben02 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 3) //'Monat 03
                                            {
                                                saldo.Soll03 = Convert.ToDouble(item[3]);
                                                saldo.Haben03 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 4) //'Monat 04
                                            {
                                                saldo.Soll04 = Convert.ToDouble(item[3]);
                                                saldo.Haben04 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 5) //'Monat 05
                                            {
                                                saldo.Soll05 = Convert.ToDouble(item[3]);
                                                saldo.Haben05 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 6) //'Monat 06
                                            {
                                                saldo.Soll06 = Convert.ToDouble(item[3]);
                                                saldo.Haben06 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 7) //'Monat 07
                                            {
                                                saldo.Soll07 = Convert.ToDouble(item[3]);
                                                saldo.Haben07 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 8) //'Monat 08
                                            {
                                                saldo.Soll08 = Convert.ToDouble(item[3]);
                                                saldo.Haben08 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 9) //'Monat 09
                                            {
                                                saldo.Soll09 = Convert.ToDouble(item[3]);
                                                saldo.Haben09 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 10) //'Monat 10
                                            {
                                                saldo.Soll10 = Convert.ToDouble(item[3]);
                                                saldo.Haben10 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 11) //'Monat 11
                                            {
                                                saldo.Soll11 = Convert.ToDouble(item[3]);
                                                saldo.Haben11 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 12) //'Monat 12
                                            {
                                                saldo.Soll12 = Convert.ToDouble(item[3]);
                                                saldo.Haben12 = Convert.ToDouble(item[4]);
                                            }
                                            // Periods 13 and 14 are read separately here and added
                                            // into month 12 below.
                                            if (Laufzeit_j_n == 13) //'Monat 13 zu 12
                                            {
                                                saldo.Soll13 = Convert.ToDouble(item[3]);
                                                saldo.Haben13 = Convert.ToDouble(item[4]);
                                            }
                                            if (Laufzeit_j_n == 14) //'Monat 14 zu 12
                                            {
                                                saldo.Soll14 = Convert.ToDouble(item[3]);
                                                saldo.Haben14 = Convert.ToDouble(item[4]);
                                            }
                                        }

                                    }


                                    // Folds the extra periods into month 12. For example Soll12
                                    // 10, Soll13 5 and Soll14 1 give Soll12 16, and 13 and 14 are
                                    // reset to 0.
                                    saldo.Soll12 = saldo.Soll12 + saldo.Soll13 + saldo.Soll14;
                                    saldo.Haben12 = saldo.Haben12 + saldo.Haben13 + saldo.Haben14;
                                    saldo.Soll13 = 0;
                                    saldo.Soll14 = 0;
                                    saldo.Haben13 = 0;
                                    saldo.Haben14 = 0;


                                    // konto is empty only when the account was rejected, skipped
                                    // or mapped to an opening counter account, and then no posting
                                    // is made.
                                    if (!string.IsNullOrEmpty(konto))
                                    {

                                        // An opening-balance posting with BUCHUNGSSL "7", made
                                        // only when the signed opening balance is not zero.
                                        if (saldo.EbSaldo != 0) //'AB-Salden die Buchungen
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "7";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;

                                            // The counter account is chosen by scaling the old
                                            // number. If old times the ledger multiplier stays
                                            // within the ledger range, the ledger opening account
                                            // is used. If old times the person multiplier falls
                                            // within the debtor range, the debtor one is used.
                                            // Anything else takes the creditor one.
                                            if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                            {
                                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                            }
                                            else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                            {
                                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                            }
                                            else
                                            {
                                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                            }

                                            // The signed opening balance becomes the amount, dated
                                            // on fiscal month 1.
                                            buchung.BETRAG = saldo.EbSaldo;
                                            buchung.WjMonat = 1;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            // The receipt number joins the new account and the
                                            // month; for example account 1200 in month 3 gives
                                            // "1200_3".
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        // Each non-zero monthly Soll value becomes a positive
                                        // posting against the clearing account, with BUCHUNGSSL
                                        // "4", dated by BuchungsMonat for that month.
                                        if (saldo.Soll01 != 0) //'Monatsergebnis Januar
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll01;
                                            buchung.WjMonat = 1;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        // Each non-zero Haben value becomes a separate posting
                                        // with the amount negated. For example Haben01 80 gives
                                        // -80, so the Soll and Haben of one month make two
                                        // postings.
                                        if (saldo.Haben01 != 0) //'Monatsergebnis Januar
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben01 * (-1));
                                            buchung.WjMonat = 1;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        // Months 2 to 12 repeat the same Soll and Haben pattern,
                                        // changing only the month number. Month 12 already
                                        // includes the folded periods 13 and 14.
                                        if (saldo.Soll02 != 0) //'Monatsergebnis Februar
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll02;
                                            buchung.WjMonat = 2;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben02 != 0) //'Monatsergebnis Februar
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben02 * (-1));
                                            buchung.WjMonat = 2;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll03 != 0) //'Monatsergebnis März
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll03;
                                            buchung.WjMonat = 3;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben03 != 0) //'Monatsergebnis März
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben03 * (-1));
                                            buchung.WjMonat = 3;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll04 != 0) //'Monatsergebnis April
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll04;
                                            buchung.WjMonat = 4;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben04 != 0) //'Monatsergebnis April
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben04 * (-1));
                                            buchung.WjMonat = 4;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll05 != 0) //'Monatsergebnis Mai
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll05;
                                            buchung.WjMonat = 5;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben05 != 0) //'Monatsergebnis Mai
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben05 * (-1));
                                            buchung.WjMonat = 5;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll06 != 0) //'Monatsergebnis Juni
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll06;
                                            buchung.WjMonat = 6;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben06 != 0) //'Monatsergebnis Juni
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben06 * (-1));
                                            buchung.WjMonat = 6;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll07 != 0) //'Monatsergebnis Juli
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll07;
                                            buchung.WjMonat = 7;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben07 != 0) //'Monatsergebnis Juli
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben07 * (-1));
                                            buchung.WjMonat = 7;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll08 != 0) //'Monatsergebnis August
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll08;
                                            buchung.WjMonat = 8;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben08 != 0) //'Monatsergebnis August
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben08 * (-1));
                                            buchung.WjMonat = 8;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll09 != 0) //'Monatsergebnis September
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll09;
                                            buchung.WjMonat = 9;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben09 != 0) //'Monatsergebnis September
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben09 * (-1));
                                            buchung.WjMonat = 9;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll10 != 0) //'Monatsergebnis Oktober
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll10;
                                            buchung.WjMonat = 10;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben10 != 0) //'Monatsergebnis Oktober
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben10 * (-1));
                                            buchung.WjMonat = 10;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll11 != 0) //'Monatsergebnis November
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll11;
                                            buchung.WjMonat = 11;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben11 != 0) //'Monatsergebnis November
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben11 * (-1));
                                            buchung.WjMonat = 11;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Soll12 != 0) //'Monatsergebnis Dezember
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = saldo.Soll12;
                                            buchung.WjMonat = 12;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }
                                        if (saldo.Haben12 != 0) //'Monatsergebnis Dezember
                                        {
                                            buchung = new Buchung();
                                            unterkonto = new Unterkonto();
                                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                            buchung.BUCHUNGSKREIS = VorzeichenSaldo;
                                            buchung.BUCHUNGSSL = "4";
                                            buchung.AltKonto = KONTO;
                                            buchung.KONTO = konto;
                                            buchung.UKONTO_KONTO = u_Konto;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                            buchung.BETRAG = (saldo.Haben12 * (-1));
                                            buchung.WjMonat = 12;
                                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                        }

                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Releases the parsed rows once all accounts are done.
            list_lines.Clear();
        }

        /// <summary>
        /// Reads mowert.asc into balance-list entries split into ledger, debtor and creditor lists.
        /// It works out yearly totals and the closing balance per account, and in mode 0 adds an
        /// opening-balance posting for every account with a non-zero opening balance. It scans the
        /// rows the same way as Buchungen_Saldenliste. Labels come from Dict_Beschriftungen, so
        /// without a preceding Kontenstamm run they stay empty.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Distinct old account numbers, used as a set.
            Dictionary<int, int> Dict_KontenListe = new Dictionary<int, int>();

            List<string[]> list_lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);


            int SaldenListeZeile = 0;

            foreach (var item in list_lines)
            {
                int Validation;
                // Only rows whose first field parses as an Int32 contribute an account; header
                // lines drop out.
                if (Int32.TryParse(item.First().Split(';').ElementAt(0), out Validation))
                {
                    if (!Dict_KontenListe.ContainsKey(Validation))
                    {
                        Dict_KontenListe.Add(Validation, 0);
                    }
                }
            }

            // One Saldo per account, dated at the end of the fiscal year and carrying the clearing
            // account as its counter account.
            foreach (KeyValuePair<int, int> kvp in Dict_KontenListe)
            {

                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                SaldenListeZeile++;
                saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                // The int key turned into text is the old account number.
                saldo.AltKonto = kvp.Key.ToString();
                double Validation;

                if (Double.TryParse(saldo.AltKonto, out Validation))
                {
                    saldo.AltKonto = Validation.ToString();
                }
                bool skip;
                if (Double.TryParse(saldo.AltKonto, out Validation))
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                }
                else
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                }

                // Accounts on the skip list get no balance entry and no opening posting.
                if (!skip)
                {
                    // Maps the old number through the chart-of-accounts conversion with the
                    // chart-change flag.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                    // A sub-account suffix is cut off, so "4400.1" is listed as "4400". Balances
                    // are kept per main account number.
                    string[] Konto = saldo.KONTO.Split(new char[] { '.' });
                    if (Konto.Length > 1)
                    {
                        saldo.KONTO = Konto[0];
                    }

                    // Extends the mapped number to the target length, using the old number and the
                    // factors. A KONTO that is not numeric gets no balance.
                    long kontoNummer;
                    if (!long.TryParse(saldo.KONTO, out kontoNummer))
                    {
                        continue;
                    }
                    saldo.NEU_KontoNummernErweiternKonto(kontoNummer, saldo.AltKonto, faktoren);

                    // Full scan of all rows for this account, as in Buchungen_Saldenliste.
                    foreach (var item in list_lines)
                    {
                        Int32 altKonto_Int = 0;
                        int Laufzeit_j_n = 0;
                        int Validation_Int;


                        if (Int32.TryParse(item[0], out Validation_Int))
                        {
                            altKonto_Int = Validation_Int;
                        }

                        // Positions 4–5 of the second field give the period; the field must have
                        // at least six characters.
                        if (Int32.TryParse(item[1].Substring(4, 2), out Validation_Int))
                        {
                            Laufzeit_j_n = Validation_Int;
                        }

                        // Rows of other accounts are ignored. A repeated period overwrites the
                        // earlier values.
                        if (altKonto_Int == Convert.ToInt32(saldo.AltKonto))
                        {

                            // Period 0 is the opening balance from column 5. Its sign decides
                            // whether it lands in EbSoll or EbHaben.
                            if (Laufzeit_j_n == 0) //'AB-Werte
                            {
                                saldo.EbSaldo = Convert.ToDouble(item[5]);

                                if (saldo.EbSaldo < 0)
                                {
                                    saldo.EbHaben = saldo.EbSaldo * (-1);
                                }
                                else
                                {
                                    saldo.EbSoll = saldo.EbSaldo;
                                }
                            }
                            if (Laufzeit_j_n == 1) //'Monat 01
                            {
                                saldo.Soll01 = Convert.ToDouble(item[3]);
                                saldo.Haben01 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 2) //'Monat 02
                            {
                                saldo.Soll02 = Convert.ToDouble(item[3]);
                                saldo.Haben02 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 3) //'Monat 03
                            {
                                saldo.Soll03 = Convert.ToDouble(item[3]);
                                saldo.Haben03 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 4) //'Monat 04
                            {
                                saldo.Soll04 = Convert.ToDouble(item[3]);
                                saldo.Haben04 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 5) //'Monat 05
                            {
                                saldo.Soll05 = Convert.ToDouble(item[3]);
                                saldo.Haben05 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 6) //'Monat 06
                            {
                                saldo.Soll06 = Convert.ToDouble(item[3]);
                                saldo.Haben06 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 7) //'Monat 07
                            {
                                saldo.Soll07 = Convert.ToDouble(item[3]);
                                saldo.Haben07 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 8) //'Monat 08
                            {
                                saldo.Soll08 = Convert.ToDouble(item[3]);
                                saldo.Haben08 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 9) //'Monat 09
                            {
                                saldo.Soll09 = Convert.ToDouble(item[3]);
                                saldo.Haben09 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 10) //'Monat 10
                            {
                                saldo.Soll10 = Convert.ToDouble(item[3]);
                                saldo.Haben10 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 11) //'Monat 11
                            {
                                saldo.Soll11 = Convert.ToDouble(item[3]);
                                saldo.Haben11 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 12) //'Monat 12
                            {
                                saldo.Soll12 = Convert.ToDouble(item[3]);
                                saldo.Haben12 = Convert.ToDouble(item[4]);
                            }
                            // Periods 13 and 14 are collected here and merged into month 12 below.
                            if (Laufzeit_j_n == 13) //'Monat 13 zu 12
                            {
                                saldo.Soll13 = Convert.ToDouble(item[3]);
                                saldo.Haben13 = Convert.ToDouble(item[4]);
                            }
                            if (Laufzeit_j_n == 14) //'Monat 14 zu 12
                            {
                                saldo.Soll14 = Convert.ToDouble(item[3]);
                                saldo.Haben14 = Convert.ToDouble(item[4]);
                            }

                        }

                    }

                    // Month 12 absorbs periods 13 and 14, so the yearly sums below count them
                    // once.
                    saldo.Soll12 = saldo.Soll12 + saldo.Soll13 + saldo.Soll14;
                    saldo.Haben12 = saldo.Haben12 + saldo.Haben13 + saldo.Haben14;

                    saldo.Soll13 = 0;
                    saldo.Soll14 = 0;
                    saldo.Haben13 = 0;
                    saldo.Haben14 = 0;

                    // Yearly Soll and Haben totals are the twelve month values added up and
                    // rounded to two decimals.
                    saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                    // The yearly movement is total Soll minus total Haben.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    // Closing balance equals opening balance plus movement. For example EbSaldo
                    // 100, Soll total 50 and Haben total 30 give movement 20 and EndSaldo 120.
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    // The label is looked up under the mapped number. An account not found in
                    // kto.asc keeps an empty label.
                    string Bezeichnung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        Bezeichnung = Dict_Beschriftungen[saldo.KONTO];
                    }

                    saldo.BEZEICHNUNG = Bezeichnung;

                    // Classifies by scaling the old number with the ledger multiplier. Within the
                    // ledger range the account gets type "s".
                    if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        saldo.TypKonto = "s";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(saldo.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // Within the debtor range, with the old number scaled by the person
                        // multiplier, the account gets type "d".
                        saldo.TypKonto = "d";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        // Everything above both ranges counts as creditor, type "k".
                        saldo.TypKonto = "k";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }

                    //'Buchungen(Open Balance)
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // Opening-balance posting for mode 0 only, because in mode 1
                        // Buchungen_Saldenliste has already created one.
                        Buchung buchung_EB = new Buchung();
                        buchung_EB.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung_EB.WjMonat = 1;
                        buchung_EB.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung_EB.AltKonto = saldo.AltKonto;
                        // The new account comes from Ermitteln_Konto again, independently of
                        // saldo.KONTO.
                        buchung_EB.KONTO = buchung_EB.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        bool skip_EB;
                        if (Double.TryParse(buchung_EB.AltKonto, out Validation))
                        {
                            skip_EB = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung_EB.AltKonto).ToString());
                        }
                        else
                        {
                            skip_EB = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (!skip_EB)
                        {
                            // Marked with receipt "SV" and BUCHUNGSSL "7", dated at the start of
                            // the fiscal year.
                            buchung_EB.BELEGNR = "SV";
                            buchung_EB.BUCHUNGSSL = "7";
                            buchung_EB.BELEGDATUM = buchung_EB.BUCHUNGSDATUMTAG;
                            // The signed opening balance is both the amount and
                            // BetragSaldovortrag.
                            buchung_EB.BETRAG = saldo.EbSaldo;
                            buchung_EB.BetragSaldovortrag = buchung_EB.BETRAG;
                            buchung_EB.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            // The counter account follows the type found above: ledger, debtor or
                            // creditor opening account.
                            if (saldo.TypKonto == "s")
                            {
                                buchung_EB.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (saldo.TypKonto == "d")
                            {
                                buchung_EB.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung_EB.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            thirdPartyProvidersImport.ListeBuchung.Add(buchung_EB);

                        }
                    }

                }

            }

            // The parsed rows are released before sorting.
            list_lines.Clear();


            // The three balance lists are ordered by numeric new account, which requires every
            // KONTO to parse as Int64.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

    }
}
#endregion
