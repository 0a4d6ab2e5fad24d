/*
 * Recognises one third-party bookkeeping export and turns it into the toolbox's import lists.
 * CanConvert and SetControls decide whether this provider applies.
 * MandantenstammAusWirtschaftsjahr reads index.xml and the three master CSV files to fill one
 * Mandantenstamm with name, place, chart of accounts and account lengths. DatenEinlesen then picks
 * the selected CSV files and runs Sachkonten, Debitoren, Kreditoren and Buchungen in that order.
 * These fill the passed ThirdPartyProvidersImport and the type-level note lists for rejected
 * accounts. Every file is read with the code page held in the encoding property.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one export format. Its only instance state is the encoding property and three
    /// settable flags, so calls share nothing else between them.
    /// </summary>
    internal class Gsd : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed label. The bookings path below likewise ends in Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// Settable flags with no reads inside this class. Callers set and read them through the
        /// interface.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Fixed capability switches. Only the Mandant pair combines Checked true with Enabled
        /// false. Anlagenbuchhaltung, OpListen and SaldenListen return false for both.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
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
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }
        /// <summary>
        /// Document preparation, free fields and the prefix options are all switched off. The two
        /// prefix values stay 0 to match.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// The class has no ToString override, so this is the full type name. Callers take
        /// Split('.').Last() to get the bare name, e.g.
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Gsd" becomes "Gsd".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Accepts the export only when all five name patterns appear somewhere in the given paths,
        /// compared on the lower-cased file name. One file may satisfy several patterns. An empty
        /// sequence leaves every flag false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // A name beginning with "2" marks the bookings file. DatenEinlesen uses the same test
            // to pick it.
            var StartFileName = "2";
            var sachkontenstamm = "sachkontenstamm";
            var debitorenstamm = "debitorenstamm";
            var kreditorenstamm = "kreditorenstamm";
            var indexxml = "index.xml";

            var resultStartFileName = false;
            var resultsachkontenstamm = false;
            var resultdebitorenstamm = false;
            var resultkreditorenstamm = false;
            var resultindexxml = false;

            foreach (var FremdanbieterInfo in FremdanbieterInfos)
            {
                FileInfo info = new FileInfo(FremdanbieterInfo);
                // Each test runs on every file without else, so a single name such as
                // "2_sachkontenstamm.csv" sets two flags at once.
                if (info.Name.ToLower().StartsWith(StartFileName))
                {
                    resultStartFileName = true;
                }
                if (info.Name.ToLower().Contains(sachkontenstamm))
                {
                    resultsachkontenstamm = true;
                }
                if (info.Name.ToLower().Contains(debitorenstamm))
                {
                    resultdebitorenstamm = true;
                }
                if (info.Name.ToLower().Contains(kreditorenstamm))
                {
                    resultkreditorenstamm = true;
                }
                if (info.Name.ToLower().Contains(indexxml))
                {
                    resultindexxml = true;
                }
            }

            // The non-short-circuit & still needs all five flags true. For example, a folder with
            // index.xml, the three master files and "2024.csv" passes, but dropping index.xml
            // makes it fail.
            return resultStartFileName & resultsachkontenstamm & resultdebitorenstamm & resultkreditorenstamm & resultindexxml;
        }

        /// <summary>
        /// Exact, case-sensitive match against EmbeddedProvider. A differently cased provider name
        /// returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var result = false;
            var list = EmbeddedProvider();
            foreach (var item in list)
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
        /// Windows code page 1252, used by every ReadAllLines and PrepareData call in this class.
        /// Set it before reading to change how umlauts in the CSV files decode.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// Builds a new one-element list on each call, so changing it does not affect later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string> { "GSD" };
        }

        /// <summary>
        /// Bestimmung des SKR und der Länge der Sachkonten:
        ///     Enthält das Konto für durchlaufende Posten 1370, ist es SKR 4, enthält es 1590, ist es SKR 3.
        ///     Die Länge dieses Kontos ergibt die Länge der Sachkonten.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Every path returns a list holding exactly this one Mandantenstamm object. Result and
            // Mandantennummer tell the caller whether detection succeeded.
            var analyse = new Analyse();
            var liste_Mandantenstamm = new List<Mandantenstamm>();
            FileInfo fileInfo;
            var MandantenstammToolbox = new Mandantenstamm();

            // Only "manuell" runs the external check that sets Result. Any other value sets Result
            // true directly and goes straight to reading the files.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MandantenstammToolbox);
            }
            else
            {
                MandantenstammToolbox.Result = true;
            }

            // When the manual check failed and ErrorResult returns "OK", the method returns at
            // once with an empty Mandantennummer. Any other answer falls through to the length
            // flags and the dtb_mandant2 step with Result still false.
            if (!MandantenstammToolbox.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    MandantenstammToolbox.Mandantennummer = string.Empty;
                    liste_Mandantenstamm.Add(MandantenstammToolbox);
                    return liste_Mandantenstamm;
                }
            }
            else
            {
                var EinlesenListe = new List<string>();
                // Counts master files in all subfolders. Two or more, for example one per
                // fiscal-year folder, are reported through Error_AnzahlJahre_Result and end
                // detection with Result false.
                EinlesenListe = Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (EinlesenListe.Count > 1)
                {
                    MandantenstammToolbox.Error_AnzahlJahre_Result(EinlesenListe.Count, NameDerKlasse.Split('.').Last());
                    EinlesenListe.Clear();
                    MandantenstammToolbox.Mandantennummer = string.Empty;
                    MandantenstammToolbox.Result = false;
                    liste_Mandantenstamm.Add(MandantenstammToolbox);
                    return liste_Mandantenstamm;
                }

                #region Fibu-Dateien einlesen => Mandantenstamm

                try
                {
                    // Each index.xml found in any subfolder fills the same object, so the last
                    // file enumerated decides name and place.
                    foreach (var file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        fileInfo = new FileInfo(file);
                        var Verzeichnisname = fileInfo.Directory.Name;

                        var list = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(fileInfo.FullName);

                        XmlNodeList nodes_DataSupplier = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < nodes_DataSupplier.Count; i++)
                        {
                            // Removing every "/" turns closing tags into opening ones. For example
                            // "<Name>A &amp; B</Name><Location>12345 Musterstadt</Location>"
                            // splits into "", "A &amp; B", "", "12345 Musterstadt", "". Slashes
                            // inside the text vanish as well.
                            list.Add(nodes_DataSupplier[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < list.Count; i++)
                        {
                            string[] string_seperators = new string[] { "<Name>", "<Location>", "<Comment>" };
                            // Index 1 is the name and index 3 the location only while Name comes
                            // before Location inside DataSupplier.
                            var str_DataSupplier = list[i].Split(string_seperators, StringSplitOptions.None);
                            // InnerXml keeps entities escaped, so an ampersand arrives as "&amp;"
                            // and becomes the word "und", e.g. "A und B".
                            MandantenstammToolbox.Name1 = str_DataSupplier[1].Replace("&amp;", "und");
                            MandantenstammToolbox.Kurzbezeichnung = MandantenstammToolbox.Name1;
                            // Splits at the first space only: "12345 Musterstadt Nord" gives Plz
                            // "12345" and Ort "Musterstadt Nord". A location without a space makes
                            // index 1 throw, which the catch below reports; fields set earlier
                            // keep their values.
                            var str_Location = str_DataSupplier[3].Split(new[] { ' ' }, 2);
                            MandantenstammToolbox.Plz = str_Location[0];
                            MandantenstammToolbox.Ort = str_Location[1];
                            MandantenstammToolbox.PathOriginalFibu = fileInfo.DirectoryName;
                            MandantenstammToolbox.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception e)
                {
                    // Shows the problem and carries on, so the length detection below still runs
                    // without name data.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                #endregion

                try
                {
                    var csvZeilenSachkonten = new List<string>();
                    var csvZeilenPersonenkontendeb = new List<string>();
                    var csvZeilenPersonenkontenkre = new List<string>();
                    var csvzeilenAllesKonten = new List<string>();
                    var csvzeilenPersonenkontendebAllesKonten = new List<string>();
                    var csvzeilenPersonenkontenkreAllesKonten = new List<string>();
                    var listeLaenge_Personen = new List<Int32>();
                    var listeLaenge_SK = new List<Int32>();
                    var listeLaenge_SaPeNeu = new List<Int32>();

                    csvZeilenSachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (csvZeilenSachkonten.Count > 0)
                    {
                        // Konto is column index 1, which the loops search for label text.
                        // Bezeichnung is index 0, from which the account number is taken.
                        int Konto = 1;
                        int Bezeichnung = 0;
                        var bankenkonto = string.Empty;
                        var durchlaufendeposten_fremdewaehrung = string.Empty;
                        var forderungenausll = string.Empty;
                        var geldtransit = string.Empty;
                        var kassenkonto = string.Empty;
                        var sonstigefremdewaehrung = string.Empty;
                        var verrechnungskonto = string.Empty;
                        var verbindlichkeitenausLLusl = string.Empty;

                        // Only the first master file is read; the count check above already ended
                        // the method when there were more.
                        csvzeilenAllesKonten = File.ReadAllLines(csvZeilenSachkonten[0], encoding).ToList();
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            // Each loop takes the first row whose column 1, without quotes and
                            // lower-cased, starts with its prefix. It parses column 0 as Int64 and
                            // back, so "0001200" becomes "1200". A non-numeric number or a row
                            // with a single column throws and ends the whole block in the catch
                            // below. No match leaves the value empty.
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                bankenkonto = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                bankenkonto = Convert.ToString(Convert.ToInt64(bankenkonto));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("durchlaufende posten"))
                            {
                                durchlaufendeposten_fremdewaehrung = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                durchlaufendeposten_fremdewaehrung = Convert.ToString(Convert.ToInt64(durchlaufendeposten_fremdewaehrung));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                forderungenausll = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                forderungenausll = Convert.ToString(Convert.ToInt64(forderungenausll));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                geldtransit = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                kassenkonto = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                kassenkonto = Convert.ToString(Convert.ToInt64(kassenkonto));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            // The row starting with "edv" feeds sonstigefremdewaehrung.
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                sonstigefremdewaehrung = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                sonstigefremdewaehrung = Convert.ToString(Convert.ToInt64(sonstigefremdewaehrung));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            // The row starting with "saldovortrag" feeds verrechnungskonto.
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("saldovortrag"))
                            {
                                verrechnungskonto = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                verrechnungskonto = Convert.ToString(Convert.ToInt64(verrechnungskonto));
                                break;
                            }
                        }
                        for (int i = 0; i < csvzeilenAllesKonten.Count; i++)
                        {
                            if (csvzeilenAllesKonten[i].Split(';').ElementAt(Konto).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                verbindlichkeitenausLLusl = csvzeilenAllesKonten[i].Split(';').ElementAt(Bezeichnung).Replace("\"", string.Empty);
                                verbindlichkeitenausLLusl = Convert.ToString(Convert.ToInt64(verbindlichkeitenausLLusl));
                                break;
                            }
                        }

                        // Passes the seven numbers found above. The account whose label starts
                        // with "durchlaufende posten" is used only for the chart and the length
                        // that follow.
                        MandantenstammToolbox.SkrParameter(MandantenstammToolbox, bankenkonto, forderungenausll, geldtransit, kassenkonto, sonstigefremdewaehrung, verrechnungskonto, verbindlichkeitenausLLusl);
                        // Tested with Contains in this order, so a number containing both digit
                        // groups ends as "3". A number containing neither leaves SKR as it was.
                        if (durchlaufendeposten_fremdewaehrung.Contains("1370")) { MandantenstammToolbox.SKR = "4"; }
                        if (durchlaufendeposten_fremdewaehrung.Contains("1590")) { MandantenstammToolbox.SKR = "3"; }

                        // The list holds at most one entry, so Max is simply that account's
                        // length. For example "1370" gives LaengeSachkonten "4". The list is empty
                        // again when it reaches Personen_Laengen below.
                        listeLaenge_SK = new List<int>();
                        if (!string.IsNullOrEmpty(durchlaufendeposten_fremdewaehrung))
                        {
                            listeLaenge_SK.Add(durchlaufendeposten_fremdewaehrung.Length);
                        }
                        if (listeLaenge_SK.Count > 0)
                        {
                            var max = listeLaenge_SK.Max();
                            MandantenstammToolbox.LaengeSachkonten = max.ToString();
                            MandantenstammToolbox.SkrArt = "ermittelt";
                            listeLaenge_SK.Clear();
                        }
                    }

                    // Takes column 0 of every debitor row. If it parses as a number, it is
                    // reformatted to drop leading zeros ("010001" becomes "10001", length 5).
                    // Non-numeric values such as a header cell keep their own length and are
                    // counted too.
                    csvZeilenPersonenkontendeb = Directory.EnumerateFiles(PathZeitraum, "debitorenstamm*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (csvZeilenPersonenkontendeb.Count > 0)
                    {
                        csvzeilenPersonenkontendebAllesKonten = File.ReadAllLines(csvZeilenPersonenkontendeb[0], encoding).ToList();
                        foreach (var zeileDeb in csvzeilenPersonenkontendebAllesKonten)
                        {
                            var zd = zeileDeb.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double result;
                            if (double.TryParse(zd, out result)) { zd = result.ToString(); }
                            listeLaenge_SaPeNeu.Add(zd.Length);
                            listeLaenge_Personen.Add(zd.Length);
                        }
                    }

                    // Creditor lengths join the same two lists, so Personen_Laengen sees debitors
                    // and creditors pooled.
                    csvZeilenPersonenkontenkre = Directory.EnumerateFiles(PathZeitraum, "kreditorenstamm*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (csvZeilenPersonenkontenkre.Count > 0)
                    {
                        csvzeilenPersonenkontenkreAllesKonten = File.ReadAllLines(csvZeilenPersonenkontenkre[0], encoding).ToList();
                        foreach (var zeileKre in csvzeilenPersonenkontenkreAllesKonten)
                        {
                            var zk = zeileKre.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double result;
                            if (double.TryParse(zk, out result)) { zk = result.ToString(); }
                            listeLaenge_SaPeNeu.Add(zk.Length);
                            listeLaenge_Personen.Add(zk.Length);
                        }
                    }

                    // Personen_Laengen decides the person account length from the pooled lengths
                    // and sets Result. When Result is false, the method returns immediately with
                    // an empty Mandantennummer.
                    MandantenstammToolbox.Personen_Laengen(MandantenstammToolbox, listeLaenge_SaPeNeu, listeLaenge_SK, listeLaenge_Personen);
                    if (!MandantenstammToolbox.Result)
                    {
                        MandantenstammToolbox.Mandantennummer = string.Empty;
                        liste_Mandantenstamm.Add(MandantenstammToolbox);
                        return liste_Mandantenstamm;
                    }
                    listeLaenge_SaPeNeu.Clear();
                    listeLaenge_Personen.Clear(); listeLaenge_SK.Clear();

                    csvzeilenPersonenkontenkreAllesKonten.Clear();
                    csvZeilenPersonenkontenkre.Clear();
                    csvzeilenPersonenkontendebAllesKonten.Clear();
                    csvZeilenPersonenkontendeb.Clear();
                    csvzeilenAllesKonten.Clear();
                    csvZeilenSachkonten.Clear();
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }

            // Runs on every path that gets here, including a failed manual check whose ErrorResult
            // was not "OK". A length set by any earlier step is therefore marked as "ermittelt".
            if (!string.IsNullOrEmpty(MandantenstammToolbox.LaengeSachkonten))
            {
                MandantenstammToolbox.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!string.IsNullOrEmpty(MandantenstammToolbox.LaengePersonenkonten))
            {
                MandantenstammToolbox.Art_Laenge_Personenkonten = "ermittelt";
            }

            #region Übernahme bzw. Lesen der Mandantenstammdatei Version 2 (Datei dtb_mandant2.csv)

            // Exact file name, searched in all subfolders. Every match is passed on, after all
            // detection above has run on the same object.
            var FileEinlesen = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (FileEinlesen.Count > 0)
            {
                MandantenstammToolbox.MandantenstammGespeichert(MandantenstammToolbox, FileEinlesen);
            }

            #endregion

            liste_Mandantenstamm.Add(MandantenstammToolbox);
            return liste_Mandantenstamm;
        }

        /// <summary>
        /// Scans every CSV under Path_Import and keeps one path per kind. The else-if order means a
        /// name containing a master-file stem is never taken as bookings, even if it starts with
        /// "2". Several matches of one kind leave the last enumerated. A kind whose checkbox is off
        /// keeps an empty path and its reader is skipped. The readers then run in fixed order:
        /// Sachkonten, Debitoren, Kreditoren, Buchungen.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo fileInfo;
            var sachkonten = string.Empty;
            var debitoren = string.Empty;
            var kreditoren = string.Empty;
            var buchungen = string.Empty;

            foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(file);
                var Dateiname = fileInfo.Name.ToLower();
                if (Dateiname.Contains("sachkontenstamm"))
                {
                    if (faktoren.Chk_Sachkonten)
                        sachkonten = fileInfo.FullName;
                }
                else if (Dateiname.Contains("debitorenstamm"))
                {
                    if (faktoren.Chk_Debitoren)
                        debitoren = fileInfo.FullName;
                }
                else if (Dateiname.Contains("kreditorenstamm"))
                {
                    if (faktoren.Chk_Kreditoren)
                        kreditoren = fileInfo.FullName;
                }
                else if (Dateiname.StartsWith("2"))
                {
                    if (faktoren.Chk_Buchungen)
                        buchungen = fileInfo.FullName;
                }

            }

            if (!string.IsNullOrEmpty(sachkonten)) Sachkonten(sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(debitoren)) Debitoren(debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(kreditoren)) Kreditoren(kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            if (!string.IsNullOrEmpty(buchungen)) Buchungen(buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Reads debitor rows split on ";". For each row it normalises, converts, range-checks and
        /// maps fixed columns into a Personenkonto, then sorts the list. The row counter starts at
        /// 1 and only feeds ErrorResult.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var preparedData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int zeilenummer = 0;
            foreach (var StammDebitoren in preparedData)
            {
                zeilenummer++;
                var Debitoren = new Personenkonto();
                try
                {
                    Debitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Drops leading zeros before conversion when the value is numeric, e.g.
                    // "0010001" becomes "10001".
                    Debitoren.AltKonto = StammDebitoren[0].Replace("\"", "");
                    double result;
                    if (double.TryParse(Debitoren.AltKonto, out result)) { Debitoren.AltKonto = result.ToString(); }
                    Debitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitoren.AltKonto, faktoren.KrWechselAktiv);

                    // A converted number that is not numeric is a rejection. Without a
                    // chart-of-accounts change it goes to the type-level note list, not to the
                    // passed instance. With a change active it is skipped without a note.
                    if (!double.TryParse(Debitoren.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Debitoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren);
                            continue;
                        }
                        continue;
                    }

                    // Only multipliers above 1 apply, e.g. 10001 × 10 = 100010. A multiplier of 0
                    // or 1 leaves the number as converted.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Debitoren.KONTO = Convert.ToString(Convert.ToInt64(Debitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The range check uses the multiplied number. With a range of 10000 to 69999,
                    // the 100010 above falls outside and opens the dialog.
                    if (Convert.ToInt64(Debitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Debitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // OK notes the account and moves to the next row. Any other answer returns
                        // at once, skipping the remaining rows and the final sort.
                        if (Debitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitoren);
                            continue;
                        }
                        else { return; }
                    }

                    // Fixed column positions of the export. The highest used is 102, so a shorter
                    // row throws IndexOutOfRange and ends in ErrorResult.
                    Debitoren.USTID = StammDebitoren[2].Replace("\"", "");
                    Debitoren.KURZBEZ = StammDebitoren[70].Replace("\"", "");
                    Debitoren.BEZEICHNUNG = StammDebitoren[1].Replace("\"", "");
                    Debitoren.BEZEICHNUNG2 = StammDebitoren[73].Replace("\"", "");
                    Debitoren.BEZEICHNUNG3 = StammDebitoren[74].Replace("\"", "");
                    Debitoren.ANREDE = StammDebitoren[7].Replace("\"", "");
                    Debitoren.STRASSE = StammDebitoren[100].Replace("\"", "");
                    Debitoren.LAND = StammDebitoren[53].Replace("\"", "");
                    // Only two-letter values set LandIsoCode. "DE" becomes LAND "D" with ISO code
                    // "DE", while "AT" stays "AT" in both. Longer values go to LAND unchanged.
                    if (StammDebitoren[53].Replace("\"", "").Length == 2)
                    {
                        Debitoren.LAND = Debitoren.LAND.Replace("DE", "D");
                        Debitoren.LandIsoCode = StammDebitoren[53].Replace("\"", "");
                    }
                    Debitoren.PLZ = StammDebitoren[77].Replace("\"", "");
                    Debitoren.ORT = StammDebitoren[76].Replace("\"", "");
                    Debitoren.PLZPOSTFACH = StammDebitoren[79].Replace("\"", "");
                    Debitoren.POSTFACH = StammDebitoren[80].Replace("\"", "");

                    // The group account goes through the general ledger converter. Anything after
                    // a dot is dropped ("1400.01" becomes "1400"). An empty value skips the
                    // extension, and a non-numeric one throws in Convert.ToInt64.
                    Debitoren.VERDICHTKONTO = StammDebitoren[96].Replace("\"", "");
                    Debitoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Debitoren.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    var verdichtkonto = Debitoren.VERDICHTKONTO.Split('.');
                    if (verdichtkonto.Length > 1) { Debitoren.VERDICHTKONTO = verdichtkonto[0]; }

                    if (!string.IsNullOrEmpty(Debitoren.VERDICHTKONTO))
                    {
                        Debitoren.VerdichtungskontoErweitern(Convert.ToInt64(Debitoren.VERDICHTKONTO), faktoren);
                    }

                    Debitoren.STEUERNUMMER = StammDebitoren[99].Replace("\"", "");

                    Debitoren.BANKKONTO1 = StammDebitoren[14].Replace("\"", "");
                    Debitoren.BANKNAME1 = StammDebitoren[13].Replace("\"", "");
                    Debitoren.BLZ1 = StammDebitoren[15].Replace("\"", "");
                    Debitoren.SWIFT1 = StammDebitoren[19].Replace("\"", "");
                    Debitoren.IBAN1 = StammDebitoren[40].Replace("\"", "");
                    Debitoren.EMAIL = StammDebitoren[27].Replace("\"", "");
                    Debitoren.TELEFAX = StammDebitoren[32].Replace("\"", "");
                    Debitoren.WEBADRESSE = StammDebitoren[42].Replace("\"", "");
                    Debitoren.MOBIL = StammDebitoren[71].Replace("\"", "");
                    Debitoren.TELEFON1 = StammDebitoren[101].Replace("\"", "");
                    Debitoren.TELEFON2 = StammDebitoren[102].Replace("\"", "");



                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitoren);
                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception with the row number. "OK" skips only this
                    // row; any other answer returns without sorting.
                    if (Debitoren.ErrorResult(ex, zeilenummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            preparedData.Clear();
            // Sorting by numeric KONTO is safe for every entry added here, because each one passed
            // the numeric check above.
            var SortStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = SortStammDebitoren.ToList();
        }

        /// <summary>
        /// Mirrors Debitoren, with the creditor range bounds and different column positions. The
        /// highest column used is 93, so rows need at least 94 fields.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var preparedData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int zeilenummer = 0;
            foreach (var StammKreditoren in preparedData)
            {
                zeilenummer++;
                var Kreditoren = new Personenkonto();
                try
                {
                    Kreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Kreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Kreditoren.AltKonto = StammKreditoren[0].Replace("\"", "");
                    double result;
                    if (double.TryParse(Kreditoren.AltKonto, out result)) { Kreditoren.AltKonto = result.ToString(); }
                    Kreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Kreditoren.AltKonto, faktoren.KrWechselAktiv);

                    if (!double.TryParse(Kreditoren.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Kreditoren.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditoren);
                            continue;
                        }
                        continue;
                    }
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Kreditoren.KONTO = Convert.ToString(Convert.ToInt64(Kreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    // Checked after multiplying, like Debitoren. OK notes the account and
                    // continues; any other dialog answer stops the method before sorting.
                    if (Convert.ToInt64(Kreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Kreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (Kreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditoren);
                            continue;
                        }
                        else { return; }
                    }
                    Kreditoren.KURZBEZ = StammKreditoren[64].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG = StammKreditoren[1].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG2 = StammKreditoren[69].Replace("\"", "");
                    Kreditoren.BEZEICHNUNG3 = StammKreditoren[70].Replace("\"", "");
                    Kreditoren.ANREDE = StammKreditoren[6].Replace("\"", "");
                    Kreditoren.STRASSE = StammKreditoren[92].Replace("\"", "");
                    Kreditoren.LAND = StammKreditoren[49].Replace("\"", "");
                    // Same country rule as for debitors, applied to column 49.
                    if (StammKreditoren[49].Replace("\"", "").Length == 2)
                    {
                        Kreditoren.LAND = Kreditoren.LAND.Replace("DE", "D");
                        Kreditoren.LandIsoCode = StammKreditoren[49].Replace("\"", "");
                    }
                    Kreditoren.PLZ = StammKreditoren[73].Replace("\"", "");
                    Kreditoren.ORT = StammKreditoren[71].Replace("\"", "");
                    Kreditoren.USTID = StammKreditoren[2].Replace("\"", "");
                    Kreditoren.PLZPOSTFACH = StammKreditoren[74].Replace("\"", "");
                    Kreditoren.POSTFACH = StammKreditoren[75].Replace("\"", "");

                    // Column 87 goes through the general ledger converter. Only the part before a
                    // dot is kept, and an empty result skips the extension.
                    Kreditoren.VERDICHTKONTO = StammKreditoren[87].Replace("\"", "");
                    Kreditoren.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Kreditoren.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    var verdichtkonto = Kreditoren.VERDICHTKONTO.Split('.');
                    if (verdichtkonto.Length > 1) { Kreditoren.VERDICHTKONTO = verdichtkonto[0]; }

                    if (!string.IsNullOrEmpty(Kreditoren.VERDICHTKONTO))
                    {
                        Kreditoren.VerdichtungskontoErweitern(Convert.ToInt64(Kreditoren.VERDICHTKONTO), faktoren);
                    }

                    // Unlike Debitoren, TELEFON2 comes from column 84, which lies before
                    // TELEFON1's column 93.
                    Kreditoren.STEUERNUMMER = StammKreditoren[90].Replace("\"", "");
                    Kreditoren.BANKKONTO1 = StammKreditoren[11].Replace("\"", "");
                    Kreditoren.BANKNAME1 = StammKreditoren[10].Replace("\"", "");
                    Kreditoren.BLZ1 = StammKreditoren[12].Replace("\"", "");
                    Kreditoren.SWIFT1 = StammKreditoren[17].Replace("\"", "");
                    Kreditoren.IBAN1 = StammKreditoren[36].Replace("\"", "");
                    Kreditoren.EMAIL = StammKreditoren[24].Replace("\"", "");
                    Kreditoren.TELEFAX = StammKreditoren[27].Replace("\"", "");
                    Kreditoren.WEBADRESSE = StammKreditoren[38].Replace("\"", "");
                    Kreditoren.MOBIL = StammKreditoren[67].Replace("\"", "");
                    Kreditoren.TELEFON1 = StammKreditoren[93].Replace("\"", "");
                    Kreditoren.TELEFON2 = StammKreditoren[84].Replace("\"", "");



                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Kreditoren);
                }
                catch (Exception ex)
                {
                    // "OK" from ErrorResult skips only this row; any other answer returns before
                    // sorting.
                    if (Kreditoren.ErrorResult(ex, zeilenummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            preparedData.Clear();
            var SortStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            thirdPartyProvidersImport.ListeStammKreditoren = SortStammKreditoren.ToList();
        }

        /// <summary>
        /// Reads general ledger rows. It has no multiplier or range check, but splits dotted
        /// numbers into a main account and a sub-account. A fresh Unterkonto is made per row and
        /// kept only when it is marked "UK".
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var preparedData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int zeilenummer = 0;
            foreach (var StammSachkonten in preparedData)
            {
                zeilenummer++;
                var Sachkonten = new Sachkonto();
                var Unterkonto = new Unterkonto();
                try
                {
                    Sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Sachkonten.AltKonto = StammSachkonten[0].Replace("\"", "");
                    double result;
                    if (!Sachkonten.AltKonto.Contains(".") && double.TryParse(Sachkonten.AltKonto, out result)) { Sachkonten.AltKonto = result.ToString(); }
                    Sachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonten.AltKonto, faktoren.KrWechselAktiv);

                    // Same rejection rule as the person accounts, noted in the type-level general
                    // ledger list.
                    if (!double.TryParse(Sachkonten.KONTO, out result))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Sachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonten);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }

                    // Short and long description both come from column 1.
                    Sachkonten.KURZBEZ = StammSachkonten[1].Replace("\"", "");
                    Sachkonten.BEZEICHNUNG = StammSachkonten[1].Replace("\"", "");

                    // "1200.05" gives main account "1200" and sub-account "05". The description
                    // moves to the Unterkonto, so the main entry's texts are blanked.
                    // Mandant_Nummer_Neu must be numeric or Convert.ToInt64 throws into the row
                    // catch.
                    var unterkonto = Sachkonten.KONTO.Split('.');
                    if (unterkonto.Length > 1)
                    {
                        Sachkonten.KONTO = unterkonto[0];
                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkonto[1], Sachkonten.BEZEICHNUNG, unterkonto[0]);
                        Sachkonten.KURZBEZ = "";
                        Sachkonten.BEZEICHNUNG = "";
                    }

                    // The extension needs a numeric KONTO, which the split above leaves intact.
                    double i;
                    if (double.TryParse(Sachkonten.KONTO, out i))
                    {
                        Sachkonten.Sachkonto_Nummern_Erweitern(Sachkonten, faktoren);
                    }

                    // The main account is always added, even when the row also produced a
                    // sub-account.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonten);

                    // Only an Unterkonto marked "UK" after UnterkontoSachkontoErmitteln is added.
                    // Rows without a dot never call it.
                    if (Unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }

                }
                catch (Exception ex)
                {
                    // "OK" skips this row; any other answer returns and skips both sorts below.
                    if (Sachkonten.ErrorResult(ex, zeilenummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }


            }

            preparedData.Clear();

            // Sorts by numeric KONTO. This runs outside any try, so a non-numeric entry would
            // throw to the caller.
            var SortStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = SortStammSachkonten.ToList();

            var distincted = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            try
            {
                // A failure while sorting sub-accounts only shows a message and leaves that list
                // in read order.
                var SortStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = SortStammUnterkonten.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Builds every booking in a local list and hands the list over only at the end. A stop
        /// chosen in ErrorResult therefore drops all bookings of this file, not just the failing
        /// row.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ListeBuchungen = new List<Buchung>();
            var preparedData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int zeilenummer = 0;
            foreach (var StammBuchungen in preparedData)
            {
                zeilenummer++;

                var SachkontenBuchungen = new Buchung();
                var UnterkontoBuchungen = new Unterkonto();
                try
                {
                    SachkontenBuchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 11 supplies the booking number, reused as BELEGNR2 and later as
                    // SortNumber.
                    SachkontenBuchungen.Buchungssatznummer = StammBuchungen[11].Replace("\"", "");
                    SachkontenBuchungen.BELEGNR2 = SachkontenBuchungen.Buchungssatznummer;

                    // The Int64 round trip drops leading zeros. A non-numeric account throws here
                    // and goes to ErrorResult.
                    SachkontenBuchungen.AltKonto = Convert.ToInt64(StammBuchungen[0].Replace("\"", "")).ToString();
                    double result;
                    if (double.TryParse(SachkontenBuchungen.AltKonto, out result)) { SachkontenBuchungen.AltKonto = result.ToString(); }

                    bool skipKonto = false;
                    if (double.TryParse(SachkontenBuchungen.AltKonto, out result))
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(SachkontenBuchungen.AltKonto).ToString());
                    }
                    else
                    {
                        skipKonto = kontenrahmen_Alt.SkipKonto_Check(SachkontenBuchungen.AltKonto);
                    }

                    // Accounts flagged by SkipKonto_Check are dropped silently, without a note.
                    if (skipKonto)
                    {
                        continue;
                    }

                    // Conversion may also fill UnterkontoBuchungen. A rejected account goes to the
                    // type-level booking note list and the row is skipped.
                    SachkontenBuchungen.KONTO = SachkontenBuchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, UnterkontoBuchungen).ToString();
                    if (SachkontenBuchungen.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(SachkontenBuchungen);
                        continue;
                    }

                    // DateTime.Parse uses the current culture, so the export's date format must
                    // match it. WjMonat is counted from Wj_Beginn, and month and year come from
                    // the same date.
                    SachkontenBuchungen.BUCHUNGSDATUMTAG = StammBuchungen[2].Replace("\"", "");
                    SachkontenBuchungen.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, SachkontenBuchungen.BUCHUNGSDATUMTAG);
                    SachkontenBuchungen.KaldenderJahrMonat = DateTime.Parse(SachkontenBuchungen.BUCHUNGSDATUMTAG).Month.ToString();
                    SachkontenBuchungen.KaldenderJahrJahr = DateTime.Parse(SachkontenBuchungen.BUCHUNGSDATUMTAG).Year.ToString();
                    SachkontenBuchungen.BELEGDATUM = StammBuchungen[3].Replace("\"", "");
                    // Column 3 is the voucher date. Convert.ToDateTime throws on an empty value,
                    // so that row ends in ErrorResult.
                    SachkontenBuchungen.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(SachkontenBuchungen.BELEGDATUM), faktoren);
                    SachkontenBuchungen.BU_FREIESFELD2 = StammBuchungen[4].Replace("\"", "");
                    SachkontenBuchungen.AltGegenkonto = Convert.ToInt64(StammBuchungen[5].Replace("\"", "")).ToString();
                    // A counter account of zero, e.g. "0000", which Int64 turns into "0", is
                    // replaced by the clearing account of the new chart before conversion.
                    if (SachkontenBuchungen.AltGegenkonto == "0")
                    {
                        SachkontenBuchungen.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    if (double.TryParse(SachkontenBuchungen.AltGegenkonto, out result)) { SachkontenBuchungen.AltGegenkonto = result.ToString(); }

                    SachkontenBuchungen.GEGENKONTO = SachkontenBuchungen.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, UnterkontoBuchungen).ToString();
                    // When the counter account is rejected, AltKonto and KONTO are overwritten
                    // with its values, so the note shows the offending counter account.
                    if (SachkontenBuchungen.Abgelehnt)
                    {
                        SachkontenBuchungen.AltKonto = SachkontenBuchungen.AltGegenkonto;
                        SachkontenBuchungen.KONTO = SachkontenBuchungen.GEGENKONTO;
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(SachkontenBuchungen);
                        continue;
                    }

                    // The text joins columns 7 and 22, with any ";" turned into "-".
                    SachkontenBuchungen.BUCHUNGSTEXT = StammBuchungen[7].Replace("\"", "").Replace(";", "-") + StammBuchungen[22].Replace("\"", "").Replace(";", "-");
                    SachkontenBuchungen.BU_FREIESFELD1 = StammBuchungen[8].Replace("\"", "");
                    SachkontenBuchungen.BELEGNR = StammBuchungen[9].Replace("\"", "");
                    SachkontenBuchungen.BETRAG = Convert.ToDouble(StammBuchungen[10].Replace("\"", ""));
                    if (SachkontenBuchungen.BETRAG == 0) { continue; }
                    SachkontenBuchungen.KennungEB = StammBuchungen[24].Replace("\"", "");
                    SachkontenBuchungen.BUCH_USTID = StammBuchungen[26].Replace("\"", "");
                    SachkontenBuchungen.BU_FREIESFELD19 = StammBuchungen[12].Replace("\"", "");

                    // Classifies both sides from the old account numbers, not the converted ones.
                    SachkontenBuchungen.KontoTypKontoEinzelbuchung(Convert.ToInt64(SachkontenBuchungen.AltKonto), faktoren);
                    SachkontenBuchungen.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(SachkontenBuchungen.AltGegenkonto), faktoren);

                    SachkontenBuchungen.SortNumber = SachkontenBuchungen.Buchungssatznummer;

                    // Code "7" applies when either side equals one of the three Saldovortrag
                    // accounts of the new chart, or when column 24 reads exactly "EB". For
                    // example, a GEGENKONTO equal to Neu_Skr_Sv_Kred gets "7" even with an empty
                    // KennungEB. Only these rows get BetragSaldovortrag; all others get "4".
                    if (Convert.ToInt64(SachkontenBuchungen.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(SachkontenBuchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        SachkontenBuchungen.BUCHUNGSSL = "7";
                        SachkontenBuchungen.BetragSaldovortrag = SachkontenBuchungen.BETRAG;
                    }
                    else if (Convert.ToInt64(SachkontenBuchungen.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(SachkontenBuchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        SachkontenBuchungen.BUCHUNGSSL = "7";
                        SachkontenBuchungen.BetragSaldovortrag = SachkontenBuchungen.BETRAG;
                    }
                    else if (Convert.ToInt64(SachkontenBuchungen.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(SachkontenBuchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        SachkontenBuchungen.BUCHUNGSSL = "7";
                        SachkontenBuchungen.BetragSaldovortrag = SachkontenBuchungen.BETRAG;
                    }
                    else if (SachkontenBuchungen.KennungEB == "EB")
                    {
                        SachkontenBuchungen.BUCHUNGSSL = "7";
                        SachkontenBuchungen.BetragSaldovortrag = SachkontenBuchungen.BETRAG;
                    }
                    else
                    {
                        SachkontenBuchungen.BUCHUNGSSL = "4";
                    }

                    ListeBuchungen.Add(SachkontenBuchungen);
                }
                catch (Exception ex)
                {
                    if (SachkontenBuchungen.ErrorResult(ex, zeilenummer).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            preparedData.Clear();

            // Runs only when the loop finished without a stop, passing every accepted booking at
            // once.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(ListeBuchungen, faktoren);
        }
    }
}
