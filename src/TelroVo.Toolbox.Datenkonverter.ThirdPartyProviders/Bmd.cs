/*
 * Turns an export folder from one accounting product into client master data, general-ledger
 * accounts, sub-accounts, customers, suppliers and postings. CanConvert checks that all five
 * required export files exist, and MandantenstammAusWirtschaftsjahr reads the client's name and
 * place from index.xml and works out account lengths and key account numbers. DatenEinlesen then
 * picks the selected CSV files and calls DatenfelderErmitteln first, which maps each index.xml
 * column name to a column position. Only after that do the four readers run, each filling a list
 * on the shared ThirdPartyProvidersImport object. Every file read in the class uses the encoding
 * property.
 */
using System.Collections.Generic;
using System;
using System.IO;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using System.Linq;
using System.Windows.Forms;
using System.Xml;


using System.Text;
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for one export format. The flag properties tell the caller
    /// which import options to offer and preset, and the methods handle detection, client detection
    /// and reading. Apart from encoding and three settable flags, the class holds no state: results
    /// go into the ThirdPartyProvidersImport and Mandantenstamm objects passed in.
    /// </summary>
    public class Bmd : IThirdPartyProvider
    {
        #region Eigenschaften

        /// <summary>
        /// The label_Aufbereitungsart text [readonly]
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        /// <summary>
        /// Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung are plain
        /// auto-properties, so whatever the caller assigns is kept. No code in this class reads
        /// them.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Show : Controlling(SAP) - Wird in Allgemein angezeigt
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        /// <summary>
        /// Show : Steuerschluessel_Verwaltung(Lexware) - Wird in Allgemein angezeigt
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// From here on every getter returns a constant. Asset accounting, open-item lists, balance
        /// lists, document preparation and all prefix options are always off, and both prefix
        /// values are 0. Changing one of these constants changes what is offered for every import
        /// of this format.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Show : Buchungen
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }

        /// <summary>
        /// Show : Buchungen Default
        /// </summary>
        public bool chk_Buchungen_Checked { get { return true; } }

        /// <summary>
        /// Show : Debitoren
        /// </summary>
        public bool chk_Debitoren_Enabled { get { return true; } }

        /// <summary>
        /// Show : Debitoren checked
        /// </summary>
        public bool chk_Debitoren_Checked { get { return true; } }

        /// <summary>
        /// Show : Finanzbuchhaltung
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        /// <summary>
        /// Accounts, customers, suppliers and postings are all offered and preselected, so by
        /// default DatenEinlesen reads all four CSV files.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        /// <summary>
        /// Show : Kreditoren
        /// </summary>
        public bool chk_Kreditoren_Enabled { get { return true; } }

        /// <summary>
        /// Show : Kreditoren checked
        /// </summary>
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client master option reports checked but not enabled, so client data is always taken
        /// and this class offers no way to switch it off.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }

        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }

        public bool chk_OpListen_Checked { get { return false; } }

        /// <summary>
        /// Show : Sachkonten
        /// </summary>
        public bool chk_Sachkonten_Enabled { get { return true; } }

        /// <summary>
        /// Show : Sachkonten checked
        /// </summary>
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }

        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// FreieFelder is true; BuchungenKontenblatt fills BU_FREIESFELD1 with the raw counter
        /// account of each posting.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        /// <summary>
        /// CheckBoxen for Konten - BMD müssen gesetzt sein
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        public bool Praefix_Freischalten { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Returns the default object ToString, which is the fully qualified type name. Callers in
        /// this class take Split('.').Last() of it to get the bare class name for Provider and for
        /// error texts.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }
        #endregion

        #region Methoden
        /// <summary>
        /// Decides from a list of file paths whether this provider can read the export. It looks
        /// only at file names, never at contents, and returns true only if all five required files
        /// occur somewhere in the list.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            #region Variablen
            var DatName_Journal = "journal.csv";
            var DatName_Sachkonten = "sachkonten.csv";
            var DatName_Debitoren = "personenkonten_debitoren.csv";
            var DatName_Kreditoren = "personenkonten_kreditoren.csv";
            var DatName_Index = "index.xml";

            bool file_Sachkonten = false;
            bool file_Journal = false;
            bool file_Debitoren = false;
            bool file_Kreditoren = false;
            bool file_Index = false;
            #endregion
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fInfo = new FileInfo(item);
                // The journal file is matched by substring, so a name such as "2023_journal.csv"
                // also counts. The other four names must match exactly, ignoring case.
                if (fInfo.Name.ToLower().Contains(DatName_Journal)) file_Journal = true;
                if (fInfo.Name.ToLower().Equals(DatName_Sachkonten)) file_Sachkonten = true;
                if (fInfo.Name.ToLower().Equals(DatName_Debitoren)) file_Debitoren = true;
                if (fInfo.Name.ToLower().Equals(DatName_Kreditoren)) file_Kreditoren = true;
                if (fInfo.Name.ToLower().Equals(DatName_Index)) file_Index = true;
            }
            // Uses non-short-circuit & over all five flags, so one missing file gives false. An
            // empty list also gives false, because every flag starts out false.
            bool result = file_Journal & file_Sachkonten & file_Debitoren & file_Kreditoren & file_Index;


            return result;
        }

        /// <summary>
        /// Returns a new single-entry list on every call. SetControls compares against it, so any
        /// name added here is accepted there too.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> listeName = new List<string>() { "BMD" };
            return listeName;

        }

        /// <summary>
        /// Returns true only if ProviderName equals one of the EmbeddedProvider names exactly,
        /// compared case-sensitively. Otherwise it returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool gefunden = false;

            foreach (var name in this.EmbeddedProvider())
            {
                if (name == ProviderName)
                {
                    gefunden = true;
                    break;
                }
            }





            return gefunden;
        }

        /// <summary>
        /// Builds the client record for one export folder (PathZeitraum) and always returns a list
        /// with one Mandantenstamm. Steps: optionally check the folder manually; refuse folders
        /// with more than one sachkonten.csv; read name and place from index.xml; find key account
        /// numbers and person-account lengths; then let dtb_mandant2.csv override if present. An
        /// empty Mandantennummer together with Result false is how callers can tell that detection
        /// stopped early.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            #region Variablen

            Analyse anal = new Analyse();
            List<Mandantenstamm> liste_Man_info = new List<Mandantenstamm>();

            FileInfo fInDat;

            Mandantenstamm Mand_Stamm = new Mandantenstamm();
            #endregion
            // Only the "manuell" mode runs FremdanbieterCheckManuell, which sets
            // Mand_Stamm.Result. Any other mode assumes the folder is fine.
            if (ErkennungArt == "manuell")
            {
                anal.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mand_Stamm);//this => for protokollation in Mandantenstamm
            }
            else
            {
                Mand_Stamm.Result = true;
            }
            // When the manual check fails and ErrorResult answers "OK", an empty client entry is
            // returned at once. For any other answer, execution skips the whole reading block and
            // falls through to the dtb_mandant2.csv step at the end.
            if (!Mand_Stamm.Result)
            {
                if (anal.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mand_Stamm.Mandantennummer = string.Empty; liste_Man_info.Add(Mand_Stamm);
                    return liste_Man_info;
                }
            }
            else
            {
                #region Jahre
                List<string> ListeFilesSachkonten = new List<string>();
                // Searches subfolders too, so a folder holding several exports with their own
                // sachkonten.csv counts more than one. That case is reported through
                // Error_AnzahlJahre_Result with the count and class name, and the method returns
                // with Result false.
                ListeFilesSachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (ListeFilesSachkonten.Count > 1)
                {
                    Mand_Stamm.Error_AnzahlJahre_Result(ListeFilesSachkonten.Count, this.NameDerKlasse.Split('.').Last()).ToString();
                    ListeFilesSachkonten.Clear();
                    Mand_Stamm.Mandantennummer = string.Empty;
                    Mand_Stamm.Result = false;
                    liste_Man_info.Add(Mand_Stamm);
                    return liste_Man_info;
                }
                #endregion
                try
                {
                    #region index.xml

                    // Visits every index.xml under the folder. Each DataSupplier found overwrites
                    // the same Mand_Stamm fields, so the last supplier in the last file read wins.
                    foreach (string datName in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        fInDat = new FileInfo(datName);

                        string kurzBez = fInDat.Directory.Name;
                        List<string> ListeDataSupplier = new List<string>();
                        XmlDocument xmlDoc = new XmlDocument();
                        // With XmlResolver set to null, the loader does not fetch DTDs or other
                        // external resources that the file refers to.
                        xmlDoc.XmlResolver = null;
                        xmlDoc.Load(fInDat.FullName);
                        XmlNodeList xnList = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < xnList.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones, so the
                            // three tags below work as separators. For example, "<Name>Muster
                            // GmbH</Name><Location>Wien</Location><Comment>x</Comment>" splits
                            // into "", "Muster GmbH", "", "Wien", … and array[1] is the name,
                            // array[3] the place. Slashes inside the values are removed as well.
                            ListeDataSupplier.Add(xnList[i].InnerXml.Replace("/", ""));

                        }
                        for (int b = 0; b < ListeDataSupplier.Count; b++)
                        {
                            string[] sep = new string[] { "<Name>", "<Location>", "<Comment>" };
                            string[] array = ListeDataSupplier[b].Split(sep, StringSplitOptions.None);
                            // InnerXml keeps "&" escaped as "&amp;", so this turns "A &amp; B"
                            // into "A und B".
                            string Name1 = array[1].Replace("&amp;", "und");
                            string Ort = array[3];


                            // The short name is set to the full name. PathOriginalFibu points at
                            // the folder of this index.xml, so later steps look for the export
                            // files there.
                            Mand_Stamm.Name1 = Name1;
                            Mand_Stamm.Kurzbezeichnung = Name1;
                            Mand_Stamm.Ort = Ort;
                            Mand_Stamm.PathOriginalFibu = fInDat.DirectoryName;
                            Mand_Stamm.Provider = this.NameDerKlasse.Split('.').Last();
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // A failure here only shows a message. Detection then goes on with whatever
                    // fields were already set.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);

                }



                #region Sachkonten, Debitoren, Kreditoren

                // Finds key general-ledger accounts by label and collects the lengths of customer
                // and supplier numbers. Any exception in this block is swallowed at the end, so
                // everything after the failing step is silently left unset.
                try
                {
                    List<string> liste_Dateinamen = new List<string>();
                    List<string> liste_Sachkonten = new List<string>();
                    List<string> datenKonttenblatt = new List<string>();
                    List<string> datenDeb = new List<string>();
                    List<string> datenKred = new List<string>();
                    List<int> Konten = new List<int>();
                    List<int> Debitoren = new List<int>();
                    List<int> Kreditoren = new List<int>();

                    //Sachkonten
                    liste_Dateinamen = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (liste_Dateinamen.Count > 0)
                    {
                        // Columns are fixed here, with 0 as the account number and 1 as the label.
                        // They are not taken from index.xml as in the readers below.
                        int indexBezeichnung = 1;
                        int indexKontoNr = 0;
                        string BankKontonr = string.Empty;
                        string ForderungKontonr = string.Empty;
                        string GeldTransitKontonr = string.Empty;
                        string KassenKontonr = string.Empty;
                        string OP_DebitorenKontonr = string.Empty;
                        string EDVKontonr = string.Empty;
                        string VerbindlichkeitenKontonr = string.Empty;

                        liste_Sachkonten = File.ReadAllLines(liste_Dateinamen[0], encoding).ToList();
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            // Each of the seven loops scans all rows and keeps the first row whose
                            // label, without quotes and in lower case, starts with the given
                            // prefix. Convert.ToInt64 drops leading zeros, so "0002800" becomes
                            // "2800". A matching row with a non-numeric number throws, which ends
                            // the whole block without computing person-account lengths.
                            string bk = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (bk.StartsWith("bank"))
                            {
                                BankKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                BankKontonr = Convert.ToString(Convert.ToInt64(BankKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string fO = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (fO.StartsWith("forderungen aus"))
                            {
                                ForderungKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                ForderungKontonr = Convert.ToString(Convert.ToInt64(ForderungKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string gt = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (gt.StartsWith("geldtransit"))
                            {
                                GeldTransitKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                GeldTransitKontonr = Convert.ToString(Convert.ToInt64(GeldTransitKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string k = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (k.StartsWith("kasse"))
                            {
                                KassenKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                KassenKontonr = Convert.ToString(Convert.ToInt64(KassenKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string edv = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (edv.StartsWith("edv"))
                            {
                                EDVKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                EDVKontonr = Convert.ToString(Convert.ToInt64(EDVKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string sv = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            // The account whose label starts with "saldenvorträge, sachkonten" is
                            // stored in OP_DebitorenKontonr and reaches SkrParameter in that
                            // argument position.
                            if (sv.StartsWith("saldenvorträge, sachkonten"))
                            {
                                OP_DebitorenKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                OP_DebitorenKontonr = Convert.ToString(Convert.ToInt64(OP_DebitorenKontonr));
                                break;
                            }
                        }
                        for (int i = 0; i < liste_Sachkonten.Count; i++)
                        {
                            string v = liste_Sachkonten[i].Split(';').ElementAt(indexBezeichnung).Replace("\"", string.Empty).ToLower();
                            if (v.StartsWith("verbindlichkeiten aus"))
                            {
                                VerbindlichkeitenKontonr = liste_Sachkonten[i].Split(';').ElementAt(indexKontoNr).Replace("\"", string.Empty);
                                VerbindlichkeitenKontonr = Convert.ToString(Convert.ToInt64(VerbindlichkeitenKontonr));
                                break;
                            }
                        }

                        // Accounts not found are passed as empty strings. The argument order must
                        // match the parameter order of SkrParameter, since all seven are plain
                        // strings and a swap would not be caught.
                        Mand_Stamm.SkrParameter(Mand_Stamm, BankKontonr, ForderungKontonr, GeldTransitKontonr, KassenKontonr, EDVKontonr, OP_DebitorenKontonr, VerbindlichkeitenKontonr);
                        // Marks the general-ledger length as "ermittelt" only if SkrParameter
                        // produced a non-empty length.
                        if (!string.IsNullOrEmpty(Mand_Stamm.LaengeSachkonten)) Mand_Stamm.Art_Laenge_Sachkonten = "ermittelt";

                    }

                    //Debitoren
                    datenDeb = Directory.EnumerateFiles(PathZeitraum, "personenkonten_debitoren.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (datenDeb.Count > 0)
                    {
                        // Takes the first column of every row and removes quotes. A value that
                        // parses as a number is normalised, so "020000" becomes "20000" and counts
                        // as length 5. A non-numeric entry keeps the length of its text.
                        liste_Dateinamen = File.ReadAllLines(datenDeb[0], encoding).ToList();//Stammdatei ist vorhanden
                        for (int i = 0; i < liste_Dateinamen.Count; i++)
                        {
                            string deb = liste_Dateinamen[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double KontoD;
                            if (double.TryParse(deb, out KontoD)) deb = KontoD.ToString();

                            Konten.Add(deb.Length);
                            // Each customer length is added to both Konten and Debitoren.
                            Debitoren.Add(deb.Length);
                        }
                    }

                    //Kreditoren
                    datenKred = Directory.EnumerateFiles(PathZeitraum, "personenkonten_Kreditoren.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (datenKred.Count > 0)
                    {
                        datenKonttenblatt = File.ReadAllLines(datenKred[0], encoding).ToList();//Stammdatei ist vorhanden
                        for (int i = 0; i < datenKonttenblatt.Count; i++)
                        {
                            // Supplier numbers are handled the same way: quotes are removed and
                            // numeric values lose leading zeros before their length is taken.
                            string kred = datenKonttenblatt[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double KontoD;
                            if (double.TryParse(kred, out KontoD)) kred = KontoD.ToString();

                            Kreditoren.Add(kred.Length);
                            Debitoren.Add(kred.Length);
                        }
                    }

                    // Personen_Laengen decides the person-account lengths from the three length
                    // lists and may set Result to false. In that case the client entry is returned
                    // at once with an empty Mandantennummer.
                    Mand_Stamm.Personen_Laengen(Mand_Stamm, Konten, Kreditoren, Debitoren);
                    if (!Mand_Stamm.Result)
                    {
                        Mand_Stamm.Mandantennummer = string.Empty; liste_Man_info.Add(Mand_Stamm);
                        return liste_Man_info;
                    }
                    else
                    {

                        // As with the general ledger, the length is marked "ermittelt" only when
                        // Personen_Laengen set a non-empty length.
                        if (!string.IsNullOrEmpty(Mand_Stamm.LaengePersonenkonten)) Mand_Stamm.Art_Laenge_Personenkonten = "ermittelt";
                    }






                    // Only empties the local lists; Mand_Stamm keeps everything already written to
                    // it.
                    datenKonttenblatt.Clear();
                    datenKred.Clear();
                    datenDeb.Clear();
                    liste_Sachkonten.Clear();
                    Debitoren.Clear();
                    liste_Dateinamen.Clear();
                }
                catch (Exception ex)
                {
                    // The exception is discarded, so a failure in the account scan leaves the
                    // client entry partly filled with no message.
                    ex.ToString();
                }
                #endregion
            }
            #region Mandantenstamm

            List<string> files = new List<string>();
            // If a dtb_mandant2.csv exists anywhere below the folder, MandantenstammGespeichert is
            // handed the list of all such files. It runs even when the reading block above was
            // skipped.
            files = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (files.Count > 0)
            {
                //Protokollation
                Mand_Stamm.MandantenstammGespeichert(Mand_Stamm, files);
            }

            #endregion

            // Every path that reaches the end adds exactly one entry, so the returned list never
            // has more than one element.
            liste_Man_info.Add(Mand_Stamm);

            return liste_Man_info;
        }

        /// <summary>
        /// Used by every read in this class, from File.ReadAllLines to PrepareData. Set it before
        /// calling MandantenstammAusWirtschaftsjahr or DatenEinlesen if the export is not UTF-8.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.UTF8;
        /// <summary>
        /// Reads the export below faktoren.Path_Import into thirdPartyProvidersImport. It finds the
        /// four CSV files, builds the column maps, then runs the readers for general-ledger
        /// accounts, customers, suppliers and postings, in that order.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fInDat;
            string file_Sachkonten = string.Empty;
            string file_Personenkonten_Deb = string.Empty;
            string file_Personenkonten_Kred = string.Empty;
            string file_Buchungen = string.Empty;


            //Daten einlesen
            foreach (string datName in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fInDat = new FileInfo(datName);

                string datNamLow = fInDat.Name.ToLower();

                #region Daten zuweisen

                //Sachkonten
                if (datNamLow.Equals("sachkonten.csv"))
                {
                    // A file is only remembered when its checkbox in faktoren is set. An
                    // unselected file leaves its path empty, and its reader is not called.
                    if (faktoren.Chk_Sachkonten) file_Sachkonten = fInDat.FullName;

                }
                //Personenkonten Debitoren
                else if (datNamLow.Equals("personenkonten_debitoren.csv"))
                {
                    if (faktoren.Chk_Debitoren) file_Personenkonten_Deb = fInDat.FullName;
                }
                //Personenkonten Kreditoren
                else if (datNamLow.Equals("personenkonten_kreditoren.csv"))
                {
                    if (faktoren.Chk_Kreditoren) file_Personenkonten_Kred = fInDat.FullName;
                }
                //Kontoblatt
                else if (datNamLow.Equals("kontoblatt.csv") && faktoren.Chk_Buchungen)
                {
                    // Only a file named exactly kontoblatt.csv is used for postings, and only when
                    // Chk_Buchungen is set.
                    file_Buchungen = fInDat.FullName;
                }

                #endregion
            }

            #region Datenfelder ermitteln

            // Must run before the readers: it replaces all four column dictionaries, and every
            // reader looks up its column positions there. Without this step, each reader would
            // skip every row.
            this.DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            #endregion


            #region Daten ins Dictionary einlesen
            // General-ledger accounts are read before postings, so sub-accounts are listed before
            // posting conversion starts. Postings run last.
            if (!string.IsNullOrEmpty(file_Sachkonten)) this.Sachkonten(file_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(file_Personenkonten_Deb)) this.Debitorenstamm(file_Personenkonten_Deb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(file_Personenkonten_Kred)) this.Kreditorenstamm(file_Personenkonten_Kred, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(file_Buchungen)) this.BuchungenKontenblatt(file_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            #endregion


        }
        #endregion

        #region private

        /// <summary>
        /// Builds the four maps from column name to column position out of index.xml. For each
        /// Table whose URL names one of the four CSV files, the children of its VariableLength node
        /// are numbered in document order. When no kontoblatt file exists, the maps stay empty and
        /// no message is shown.
        /// </summary>
        void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            #region Variablen
            // Fresh dictionaries drop any column maps from an earlier import, even when no
            // index.xml is found below.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            #endregion
            #region index.xml

            var xmlErmittel = "index.xml";
            List<string> ListeFullkontoblatt = new List<string>();
            // index.xml is looked for only in the folder of the first file ending in
            // kontoblatt.csv, not beside the other CSV files.
            ListeFullkontoblatt = Directory.EnumerateFiles(faktoren.Path_Import, "*kontoblatt.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (ListeFullkontoblatt.Count > 0)
            {
                // DirectoryInfo is built from the file path itself, so Parent is the folder that
                // holds the kontoblatt file.
                DirectoryInfo dI = new DirectoryInfo(ListeFullkontoblatt.First());
                dI = dI.Parent;
                if (File.Exists(Path.Combine(dI.FullName, xmlErmittel)))
                {


                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.XmlResolver = null;

                    try
                    {
                        xmlDoc.Load(Path.Combine(dI.FullName, xmlErmittel));

                        // Each Table can match more than one of the checks below only if its URL
                        // contains more than one of the names. The kontoblatt check uses a
                        // substring as well.
                        foreach (XmlNode xmlN in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))

                        {
                            #region Variablen Sachkonten
                            if ((xmlN.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv"))
                            {
                                XmlNode VarLeng_Sachkonten = xmlN.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Positions count only children that have a Name and are not
                                    // duplicates. For example, children named Konto, Bezeichnung,
                                    // Kontoart map to 0, 1 and 2, and these are the row indexes
                                    // the readers use.
                                    int i = 0;
                                    foreach (XmlNode item in VarLeng_Sachkonten.ChildNodes)
                                    {

                                        Datenfeld DF_Sachkonten = new Datenfeld();
                                        try
                                        {
                                            DF_Sachkonten.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            ex.ToString();
                                            // A child without a Name element makes InnerText throw
                                            // on null. It is skipped without using up a position,
                                            // so the next named child takes that index.
                                            continue;
                                        }

                                        // A repeated column name keeps its first position, and the
                                        // counter does not advance for the repeat.
                                        if (thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(DF_Sachkonten.Feld))
                                        {
                                            // Doppelte Einträge werden ignoriert

                                        }
                                        else
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(DF_Sachkonten.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A Table without a VariableLength node throws here. The
                                    // continue skips the remaining checks for that Table and goes
                                    // on with the next one.
                                    ex.ToString();
                                    continue;
                                }

                            }
                            #endregion
                            #region Variablen Debitoren
                            if ((xmlN.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten_debitoren.csv"))
                            {
                                XmlNode VarLeng_Debitoren = xmlN.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode item in VarLeng_Debitoren.ChildNodes)
                                    {

                                        Datenfeld DF_Debitoren = new Datenfeld();
                                        try
                                        {
                                            DF_Debitoren.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            ex.ToString();
                                            continue;
                                        }

                                        if (thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(DF_Debitoren.Feld))
                                        {
                                            // Doppelte Einträge werden ignoriert

                                        }
                                        else
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(DF_Debitoren.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ex.ToString();
                                    continue;
                                }

                            }
                            #endregion
                            #region Variablen Kreditoren
                            if ((xmlN.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten_kreditoren.csv"))
                            {
                                XmlNode VarLeng_Kreditoren = xmlN.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode item in VarLeng_Kreditoren.ChildNodes)
                                    {

                                        Datenfeld DF_Kreditoren = new Datenfeld();
                                        try
                                        {
                                            DF_Kreditoren.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            ex.ToString();
                                            continue;
                                        }

                                        if (thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(DF_Kreditoren.Feld))
                                        {
                                            // Doppelte Einträge werden ignoriert

                                        }
                                        else
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(DF_Kreditoren.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ex.ToString();
                                    continue;
                                }

                            }
                            #endregion
                            #region Variablen Kontoblatt
                            if ((xmlN.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontoblatt.csv"))
                            {
                                XmlNode VarLeng_Kontoblatt = xmlN.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode item in VarLeng_Kontoblatt.ChildNodes)
                                    {

                                        Datenfeld DF_Kontoblatt = new Datenfeld();
                                        try
                                        {
                                            DF_Kontoblatt.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            ex.ToString();
                                            continue;
                                        }

                                        if (thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(DF_Kontoblatt.Feld))
                                        {
                                            // Doppelte Einträge werden ignoriert

                                        }
                                        else
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(DF_Kontoblatt.Feld, i);
                                            i++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ex.ToString();
                                }

                            }
                            #endregion
                        }











                    }
                    catch (Exception ex)
                    {
                        // Any failure outside the per-table catches, such as a missing URL node or
                        // an unreadable file, stops reading index.xml. The maps built so far are
                        // kept, and the user is told the conversion cannot go on.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden." + " Die Konvertierung wird abgebrochen."
                            + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus."
                                + " Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);

                    }





                }

                else MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln",
                MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            // Only empties the local file list; the maps stay on thirdPartyProvidersImport.
            ListeFullkontoblatt.Clear();
            #endregion
        }



        /// <summary>
        /// Reads general-ledger accounts row by row into ListeStammSachkonten, and sub-accounts
        /// into ListeStammUnterkonten. Rows without a Konto column are dropped. Rows whose
        /// converted number is not numeric are either listed as rejected or dropped. Finally the
        /// list is made distinct and sorted by number.
        /// </summary>
        void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] split = new string[] { ";" };
            List<string[]> lBestand = Faktoren.PrepareData(path, split, encoding);
            int Index = 0;
            foreach (var row in lBestand)
            {
                // Index is the 1-based row number passed to ErrorResult, so messages can name the
                // row that failed.
                Index++;
                #region Variablen

                Sachkonto stamm = new Sachkonto();
                Unterkonto UK = new Unterkonto();
                int index = 0;
                #endregion

                #region Konvertieren

                try
                {
                    // Every account gets the fiscal-year start as its booking day and the new
                    // client number.
                    stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stamm.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stamm.TypKonto = "S";
                    #region Konto
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Konto", out index))
                    {
                        // Quotes are removed and numeric values are normalised, so "00001200"
                        // becomes "1200" before it goes through the old chart of accounts.
                        stamm.AltKonto = row[index].Replace("\"", "");

                        double AltKonto;
                        if (double.TryParse(stamm.AltKonto, out AltKonto)) stamm.AltKonto = AltKonto.ToString();






                        // Konverter_Konto_Sachkonten maps the old number to the new chart. It gets
                        // the chart-change flag, which also decides below what happens when the
                        // result is not numeric.
                        stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stamm.AltKonto, faktoren.KrWechselAktiv);



                    }
                    else
                        continue;
                    // A non-numeric result is kept as a rejected account for the notice list only
                    // when no chart change is active. With a chart change, the row is silently
                    // dropped.
                    double kto;
                    if (double.TryParse(stamm.KONTO, out kto))
                    {

                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            stamm.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stamm);
                            continue;
                        }
                        continue;
                    }

                    #endregion
                    #region Bezeichnung
                    // Short and long label both get the raw label text.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out index))
                    {
                        stamm.KURZBEZ = row[index].Replace("\"", "");
                        stamm.BEZEICHNUNG = row[index].Replace("\"", "");
                    }
                    #endregion





                    // A number with a dot becomes a main account plus a sub-account. For example,
                    // "2800.1" gives KONTO "2800", and UnterkontoSachkontoErmitteln receives "1",
                    // the label and "2800". The main account then loses its labels, which now
                    // belong to the sub-account.
                    string[] sKonto = stamm.KONTO.Split('.');
                    if (sKonto.Length > 1)
                    {
                        stamm.KONTO = sKonto[0];
                        UK.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, sKonto[1], stamm.BEZEICHNUNG, sKonto[0]);

                        stamm.KURZBEZ = "";
                        stamm.BEZEICHNUNG = "";
                    }


                    double TeskZahl;
                    // Number extension only runs on a numeric KONTO. After the checks above, that
                    // is every account that reaches this line.
                    if (double.TryParse(stamm.KONTO, out TeskZahl)) stamm.Sachkonto_Nummern_Erweitern(stamm, faktoren);





                    #region Kontoart (Aufwand/Ertrag) : Nur bei BMD vorhanden
                    thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontoart", out index);
                    #endregion

                    // Every accepted account is added. The sub-account is added only if it was
                    // marked "UK", which happens only on the dotted-number path.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stamm);
                    if (UK.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(UK);




                }
                catch (Exception ex)
                {

                    // ErrorResult decides per failing row: "OK" goes on with the next row, any
                    // other answer ends the method. In that case the rows added so far stay, and
                    // the list is neither de-duplicated nor sorted.
                    if (stamm.ErrorResult(ex, Index).ToString() == "OK")
                    { } else return;

                }
                #endregion

            }
            lBestand.Clear();
            // Distinct relies on the equality of Sachkonto. The numeric sort needs every KONTO to
            // be an integer string, or Convert.ToInt64 throws out of this method.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Sub-accounts are sorted by main account, then by their own number. A non-numeric
            // UKTO_KONTONR would throw here.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads customers into ListeStammDebitoren. Each number is converted through the old
        /// chart, optionally multiplied, and checked against the new customer range; then name,
        /// address and tax fields are copied from the columns index.xml names. The list is sorted
        /// by number at the end.
        /// </summary>
        void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            string[] split = new string[] { ";" };
            List<string[]> lBestand = Faktoren.PrepareData(path, split, encoding);

            int Index = 0;
            foreach (var row in lBestand)
            {
                #region Variablen
                Index++;
                Personenkonto debi = new Personenkonto();
                int index = 0;
                #endregion

                #region Konvertieren

                try
                {
                    debi.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    debi.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Konto
                    // A file whose map has no "Konto" column produces no customers, because every
                    // row hits the continue below.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Konto", out index))
                    {


                        debi.AltKonto = row[index].Replace("\"", "");
                        double AltKonto;
                        if (double.TryParse(debi.AltKonto, out AltKonto)) debi.AltKonto = AltKonto.ToString();


                        debi.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(debi.AltKonto, faktoren.KrWechselAktiv);
                        double Konto;
                        if (double.TryParse(debi.KONTO, out Konto))
                        {
                            // A multiplier only applies above 1. For example, 12345 with
                            // multiplier 10 becomes 123450. Values of 0 or 1 leave the number
                            // unchanged.
                            if (faktoren.Multiplikator_Personenkonten > 1) debi.KONTO = Convert.ToString(Convert.ToInt64(debi.KONTO) * faktoren.Multiplikator_Personenkonten);
                            // A number outside Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren
                            // raises the Error_Multiplizieren dialog. OK lists the customer as a
                            // notice and skips it, while any other answer stops reading customers
                            // altogether, with no sorting.
                            if (Convert.ToInt64(debi.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(debi.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (debi.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debi);
                                    continue;
                                }
                                return;
                            }

                        }

                        else
                        {
                            // Non-numeric converted numbers are handled as for general-ledger
                            // accounts: rejected into the notice list when no chart change is
                            // active, otherwise dropped.
                            if (faktoren.KrWechselAktiv == false)
                            {
                                debi.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debi);
                                continue;
                            }
                            continue;
                        }
                    }
                    else
                        continue;
                    #endregion
                    #region KURZBEZ | BEZEICHNUNG
                    // Names come only from the "Nachname" column. An empty name becomes
                    // "automatische Anlage" for both name fields; a missing column leaves both
                    // unset.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nachname", out index))
                    {
                        debi.KURZBEZ = row[index].Replace("\"", "");
                        debi.BEZEICHNUNG = debi.KURZBEZ;

                        if (string.IsNullOrEmpty(debi.KURZBEZ))
                        {
                            debi.KURZBEZ = "automatische Anlage";
                            debi.BEZEICHNUNG = debi.KURZBEZ;
                        }
                    }
                    #endregion
                    #region Strasse
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Straße", out index))
                    {
                        debi.STRASSE = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region Ort
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out index))
                    {
                        debi.ORT = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region PLZ
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Postleitzahl", out index))
                    {
                        debi.PLZ = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region Land
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out index))
                    {
                        // Replace changes every "DE" inside the value, so "DE" becomes "D". A raw
                        // value of exactly two characters, such as "AT", is also kept unchanged as
                        // LandIsoCode.
                        debi.LAND = row[index].Replace("\"", "").Replace("DE", "D");

                        if (row[index].Replace("\"", "").Length == 2) debi.LandIsoCode = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region SteuerNummer
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Steuernummer", out index))
                    {
                        debi.STEUERNUMMER = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region USt_Id
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("USt-ID-Nr.", out index))
                    {
                        debi.USTID = row[index].Replace("\"", "");
                    }
                    #endregion
                    // Only rows that passed the number checks reach this line.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(debi);

                }
                catch (Exception ex)
                {
                    // "OK" skips just this row; any other answer ends the method, leaving the
                    // customers added so far unsorted.
                    if (debi.ErrorResult(ex, Index).ToString() == "OK")
                    { } else return;
                }
                #endregion

            }
            lBestand.Clear();
            // Sorting converts each KONTO with Convert.ToInt64, so every kept number must be an
            // integer string.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads suppliers into ListeStammKreditoren by the same steps as Debitorenstamm. It uses
        /// the supplier column map and checks numbers against the Neu_Skr_Von_Kreditoren to
        /// Neu_Skr_Bis_Kreditoren range.
        /// </summary>
        void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            string[] split = new string[] { ";" };
            List<string[]> lBestand = Faktoren.PrepareData(path, split, encoding);

            int Index = 0;
            foreach (var row in lBestand)
            {
                #region Variablen
                Index++;
                Personenkonto krei = new Personenkonto();
                int index = 0;
                #endregion

                #region Konvertieren

                try
                {
                    krei.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    krei.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Konto
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Konto", out index))
                    {


                        krei.AltKonto = row[index].Replace("\"", "");
                        double AltKonto;
                        if (double.TryParse(krei.AltKonto, out AltKonto)) krei.AltKonto = AltKonto.ToString();



                        krei.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(krei.AltKonto, faktoren.KrWechselAktiv);
                        double KtoZahl;
                        if (double.TryParse(krei.KONTO, out KtoZahl))
                        {
                            // Same multiplier rule as for customers: 7001 with multiplier 10
                            // becomes 70010, and a multiplier of 1 or less changes nothing.
                            if (faktoren.Multiplikator_Personenkonten > 1) krei.KONTO = Convert.ToString(Convert.ToInt64(krei.KONTO) * faktoren.Multiplikator_Personenkonten);
                            if (Convert.ToInt64(krei.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(krei.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // OK on the dialog lists the supplier as a notice and skips it.
                                // Any other answer ends supplier reading without sorting.
                                if (krei.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(krei);
                                    continue;
                                }
                                return;
                            }


                        }

                        else
                        {
                            // With no chart change active, a non-numeric converted number is
                            // recorded as rejected; otherwise the row is dropped silently.
                            if (faktoren.KrWechselAktiv == false)
                            {
                                krei.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(krei);
                                continue;
                            }
                            continue;
                        }








                    }
                    else
                        continue;
                    #endregion
                    #region KURZBEZ | BEZEICHNUNG
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nachname", out index))
                    {
                        krei.KURZBEZ = row[index].Replace("\"", "");
                        krei.BEZEICHNUNG = krei.KURZBEZ;

                        if (string.IsNullOrEmpty(krei.KURZBEZ))
                        {
                            krei.KURZBEZ = "automatische Anlage";
                            krei.BEZEICHNUNG = krei.KURZBEZ;
                        }
                    }
                    #endregion
                    #region Strasse
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Straße", out index))
                    {
                        krei.STRASSE = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region Ort
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out index))
                    {
                        krei.ORT = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region PLZ
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Postleitzahl", out index))
                    {
                        krei.PLZ = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region Land
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out index))
                    {
                        // As for customers, every "DE" inside the value becomes "D", and a raw
                        // two-character value becomes LandIsoCode.
                        krei.LAND = row[index].Replace("\"", "").Replace("DE", "D");

                        if (row[index].Replace("\"", "").Length == 2) krei.LandIsoCode = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region SteuerNummer
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Steuernummer", out index))
                    {
                        krei.STEUERNUMMER = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region USt_Id
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("USt-ID-Nr.", out index))
                    {
                        krei.USTID = row[index].Replace("\"", "");
                    }
                    #endregion
                    // Suppliers that failed the number checks never reach this list; they appear
                    // only among the notices, if at all.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(krei);

                }
                catch (Exception ex)
                {
                    if (krei.ErrorResult(ex, Index).ToString() == "OK")
                    { } else return;


                }
                #endregion

            }
            lBestand.Clear();
            // The numeric sort throws if any kept KONTO is not an integer string.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Converts each account-sheet row into one Buchung. It resolves the account, skips
        /// excluded accounts, rejected accounts, automatic transfers and zero amounts, and computes
        /// a signed amount from debit and credit. Finally it sets the posting key and counter
        /// account depending on whether the row is an opening balance. Unlike the other readers, it
        /// does not sort its list.
        /// </summary>
        void BuchungenKontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] split = new string[] { ";" };
            List<string[]> lBestand = Faktoren.PrepareData(path, split, encoding);

            #region Variablen


            int Index = 0;
            #endregion
            foreach (var row in lBestand)
            {
                Index++;
                #region Variablen
                int index = 0;
                Buchung buch = new Buchung();
                Unterkonto Ukto = new Unterkonto();
                #endregion

                #region Konvertierung

                try
                {
                    buch.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #region Konto
                    // Rows are read only when the map has a "Kto-Nr" column; without it, no
                    // postings are produced.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kto-Nr", out index))
                    {
                        buch.AltKonto = row[index].Replace("\"", "");
                        buch.AltKonto = row[index].Replace("\"", "");
                        double myKonto;
                        if (double.TryParse(buch.AltKonto, out myKonto)) buch.AltKonto = myKonto.ToString();

                        bool SkipKonto = false;
                        double skip;
                        // A numeric account is passed to SkipKonto_Check in integer form, so
                        // "1200.0" and "1200" are checked alike. Any other value is passed as is.
                        if (double.TryParse(buch.AltKonto, out skip)) SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buch.AltKonto).ToString());else SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buch.AltKonto);

                        if (SkipKonto) continue;

                        // Ermitteln_Konto works out the new account from faktoren and the old
                        // chart. It can mark the posting as rejected and can fill Ukto, which is
                        // otherwise unused here.
                        buch.KONTO = buch.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Ukto).ToString();
                        if (buch.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buch);
                            // A rejected posting goes only to the notice list and is not converted
                            // further.
                            continue;
                        }

                    }
                    else
                        continue;
                    #endregion
                    #region GKonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKto-Nr", out index))
                    {
                        buch.AltGegenkonto = row[index].Replace("\"", "");
                        
                        // The raw counter account is kept unconverted in the free field.
                        // GEGENKONTO itself is set further down from the booking symbol.
                        buch.BU_FREIESFELD1 = buch.AltGegenkonto;
                    }
                    #endregion
                    #region BELEGDATUM
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg-Dat", out index))
                    {

                        // Convert.ToDateTime throws on an unreadable date, which ends up in
                        // ErrorResult for this row. The document date also becomes the booking
                        // day.
                        buch.BELEGDATUM = row[index].Replace("\"", "");
                        buch.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buch.BELEGDATUM), faktoren);
                        buch.BUCHUNGSDATUMTAG = buch.BELEGDATUM;

                        // The fiscal-year month is counted from Wj_Beginn. Calendar month and year
                        // are stored as separate strings.
                        buch.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buch.BUCHUNGSDATUMTAG);
                        buch.KaldenderJahrMonat = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Month.ToString();
                        buch.KaldenderJahrJahr = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Year.ToString();

                    }
                    #endregion
                    #region BELEGNR
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg", out index))
                    {
                        buch.BELEGNR = row[index].Replace("\"", "");
                    }
                    #endregion
                    #region BUCHUNGSTEXT]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                    {
                        // Semicolons are removed from the text, so it cannot break a
                        // semicolon-separated output line.
                        buch.BUCHUNGSTEXT = row[index].Replace("\"", "").Replace(";", string.Empty);
                        // Rows whose text contains "automatische umbuchung", in any case, are
                        // skipped entirely.
                        if (buch.BUCHUNGSTEXT.ToLower().Contains("automatische umbuchung")) continue;
                    }
                    #endregion
                    #region Buchungsbetrag
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchung-Soll", out index))
                        if (!string.IsNullOrEmpty(row[index].Replace("\"", ""))) buch.BetragSoll = Convert.ToDouble(row[index].Replace("\"", ""));
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchung-Haben", out index))
                        if (!string.IsNullOrEmpty(row[index].Replace("\"", ""))) buch.BetragHaben = Convert.ToDouble(row[index].Replace("\"", ""));

                    // The signed amount is debit minus credit, rounded to two decimals. For
                    // example, debit 100.00 and no credit gives 100, and no debit with credit
                    // 250.50 gives -250.5.
                    buch.BETRAG = Math.Round(buch.BetragSoll - buch.BetragHaben, 2); //immer .. oder Soll Buchung - Haben Die Buchung so Vorzeichenunabhängig

                    // A posting whose amount rounds to zero is dropped.
                    if (buch.BETRAG == 0) continue;
                    #endregion
                    #region EBBuchung => Bemerkung : EB-Wert hat bei BMD in Spalte  10 (Buchungs-Symbol) > EB < stehen
                    // Without a "Buchungssymbol" column, neither branch runs, and BUCHUNGSSL and
                    // GEGENKONTO stay unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungssymbol", out index))
                    {
                        // Any symbol containing "eb", in any case, marks an opening balance. Its
                        // amount moves into BetragSaldovortrag, debit and credit are cleared, and
                        // the key becomes "7".
                        if (row[index].Replace("\"", "").ToLower().Contains("eb"))
                        {
                            buch.KennungEB = row[index].Replace("\"", "");
                            buch.BetragSaldovortrag = buch.BETRAG;
                            buch.BetragSoll = 0;
                            buch.BetragHaben = 0;
                            buch.BUCHUNGSSL = "7";
                            // The opening-balance counter account depends on the account range. Up
                            // to Neu_Skr_Bis_Sachkonten the general-ledger balance account is
                            // used, inside the customer range the customer one, and anything else
                            // the supplier one. For example, 1200 below a general-ledger bound of
                            // 9999 takes Neu_Skr_Sv_Sach.
                            if (Convert.ToInt64(buch.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten) buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            else if (Convert.ToInt64(buch.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buch.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren) buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            else buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();


                        }
                        else
                        {
                            // Every other posting gets key "4" and the clearing account
                            // Neu_Skr_VerrechnungsKonto as its counter account.
                            buch.BUCHUNGSSL = "4";
                            buch.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }

                    }
                    #endregion



                    #region SortNumber
                    // The document number is also the sort number.
                    buch.SortNumber = buch.BELEGNR;
                    #endregion



                    // Only rows that got past every skip above are added.
                    thirdPartyProvidersImport.ListeBuchung.Add(buch);
                }
                catch (Exception ex)
                {
                    // "OK" skips only this row. Any other answer ends reading postings, keeping
                    // those already added.
                    if (buch.ErrorResult(ex, Index).ToString() == "OK")
                    { } else return;
                }
                #endregion


            }
            // Only empties the parsed rows; the postings stay in ListeBuchung.
            lBestand.Clear();
        }

        #endregion
    }
}
