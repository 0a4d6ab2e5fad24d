/*
 * Converts the export of a third-party bookkeeping system into the toolbox's import lists.
 * CanConvert recognises the export by a file named fib_prisum.unl.
 * MandantenstammAusWirtschaftsjahr builds the client record from the folder name, index.xml and
 * bil_bk.unl. DatenEinlesen then finds fib_prisum.unl and bil_bk.unl under the import path and
 * fills the account, posting and balance lists of the ThirdPartyProvidersImport passed in.
 * Kontenstamm and Buchungssaetze both read fib_prisum.unl through GetBuchungen, which caches the
 * parsed rows in listeBuchungen for the life of the instance. Kontenstamm runs first, so
 * Saldenlisten can look up account names in the general ledger list it builds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for the fib_prisum.unl / bil_bk.unl export. The read-only properties below return
    /// fixed values that tell the surrounding program which import options this provider offers and
    /// whether they start ticked. The import methods further down read the export files and write
    /// their results into the lists of a ThirdPartyProvidersImport.
    /// </summary>
    public class Bab : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed label returned for every instance; the class never reads it itself.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// The only settable UI flag that starts as true; the other flags below are fixed getters.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Automatically { get; set; }
        /// <summary>
        /// Starts as false. The import code below keeps to a single company code: Buchungssaetze
        /// writes BUCHUNGSKREIS 0, and Saldenlisten and Buchungen_Saldenliste skip rows whose
        /// company code field is greater than 0.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; } = false;

        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Each option has an Enabled/Checked pair. Mandant is checked but not enabled, so it is
        /// always on and cannot be changed. Anlagenbuchhaltung and OpListen are neither, so they
        /// are always off and locked. Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren,
        /// Sachkonten and SaldenListen are enabled and start checked.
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
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        /// <summary>
        /// Document preparation and free fields are not offered by this provider.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        /// <summary>
        /// Cache of the parsed fib_prisum.unl rows. GetBuchungen fills it on its first call and
        /// nothing in the class resets it, so later calls get the same rows whatever path they
        /// pass. One instance therefore serves one import file.
        /// </summary>
        List<string[]> listeBuchungen;
        /// <summary>
        /// Tells the caller that the standard skip list is applied. Buchungssaetze and
        /// Buchungen_Saldenliste consult it through kontenrahmen_Alt.SkipKonto_Check.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }
        /// <summary>
        /// Account number prefixes are switched off. Both prefix checkboxes are unchecked and
        /// disabled, and the prefix values below are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get { return false; }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }

        /// <summary>
        /// Code page 1252 is used for every file this class reads: fib_prisum.unl and bil_bk.unl
        /// through Faktoren.PrepareData, and bil_bk.unl through File.ReadAllLines.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// ToString is not overridden here and the class derives only from object, so this yields
        /// the full type name "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Bab". The callers
        /// below take Split('.').Last() of it, which gives "Bab".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }
        /// <summary>
        /// Returns true if any of the given paths has a file name that, lowercased, contains
        /// "fib_prisum.unl". The match is by Contains, so "FIB_PRISUM.UNL.old" is accepted as well.
        /// The loop does not stop at the first hit, and an empty sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string fileProvider = "fib_prisum.unl";
            bool erkannt = false;
            foreach (var item in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(item);
                if (fi.Name.ToLower().Contains(fileProvider))
                    erkannt = true;
            }
            return erkannt;
        }

        /// <summary>
        /// The single provider key this class answers to. SetControls compares against it exactly,
        /// so "bab" does not match.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "BAB" };
        }

        /// <summary>
        /// Parses the file on the first call only and returns the cached rows from then on. The
        /// rows come from Faktoren.PrepareData with "|" as separator. Kontenstamm and
        /// Buchungssaetze use these same rows through this method, so the file is read only once.
        /// </summary>
        private List<string[]> GetBuchungen(string pathVerdichtungskonten)
        {
            if (listeBuchungen == null)
            {
                listeBuchungen = Faktoren.PrepareData(pathVerdichtungskonten, new string[] { "|" }, this.encoding);
            }
            return listeBuchungen;
        }

        /// <summary>
        /// Builds the client master record for one fiscal year. The returned list always holds
        /// exactly one Mandantenstamm: the early returns add one entry, and so does the end of the
        /// method. On a rejected check the entry has an empty Mandantennummer. Otherwise it carries
        /// the year and number from the folder name, the name, place and fiscal year from
        /// index.xml, and the account ranges from bil_bk.unl.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> list = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Manual detection lets analyse.FremdanbieterCheckManuell decide and set Result.
            // Automatic detection treats the path as valid without any check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            // A failed check returns the blank entry when ErrorResult answers "OK". Any other
            // answer skips the file analysis but still falls through to the dtb_mandant2.csv step
            // at the end.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = "";
                    list.Add(mandantenstamm);
                    return list;
                }
            }
            else
            {
                List<string> listeFull = new List<string>();
                // More than one fib_prisum.unl under the path means several fiscal years were
                // selected together. That is reported through Error_AnzahlJahre_Result and
                // returned as an entry with Result false. With no such file, the loop below finds
                // nothing and Jahr and Mandantennummer stay unset.
                listeFull = Directory.EnumerateFiles(PathZeitraum, "fib_prisum.unl".ToLower(), SearchOption.AllDirectories).ToList();
                if (listeFull.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(listeFull.Count, NameDerKlasse.Split('.').Last()).ToString();
                    listeFull.Clear();
                    mandantenstamm.Mandantennummer = "";
                    mandantenstamm.Result = false;
                    list.Add(mandantenstamm);
                    return list;

                }
                try
                {
                    // Only the folder that holds fib_prisum.unl is used. Its first four characters
                    // become the year and the rest the client number: folder "20231234" gives Jahr
                    // "2023" and Mandantennummer "1234". A folder name shorter than four
                    // characters throws and ends in the message box of the catch below.
                    foreach (var current in Directory.EnumerateFiles(PathZeitraum, "fib_prisum.unl", SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(current);
                        string Name = fi.Directory.Name;
                        mandantenstamm.Jahr = Name.Substring(0, 4);
                        mandantenstamm.Mandantennummer = Name.Substring(4);
                    }
                    // Every index.xml under the path is read, and every DataSupplier element in it
                    // writes the same fields of mandantenstamm. If there are several, the last one
                    // processed sets the values.
                    foreach (var current in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(current);
                        List<string> listefull = new List<string>();
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(fi.FullName);
                        XmlNodeList elemList = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < elemList.Count; i++)
                        {
                            // Removing every "/" turns closing tags such as "</Name>" into
                            // "<Name>". For example,
                            // "<Name>A</Name><Location>B</Location><Comment>C</Comment>" becomes
                            // "<Name>A<Name><Location>B<Location><Comment>C<Comment>".
                            listefull.Add(elemList[i].InnerXml.Replace("/", ""));
                        }
                        for (int ii = 0; ii < listefull.Count; ii++)
                        {
                            var il = new string[] { "<Name>", "<Location>", "<Comment>" };
                            // Splitting that string on the three opening tags gives "", "A", "",
                            // "B", "", "C", "", so the name is at index 1, the place at 3 and the
                            // comment at 5. The elements must appear in this order with no other
                            // tags between them, or the indexes shift.
                            string[] test = listefull[ii].Split(il, StringSplitOptions.None);
                            // InnerXml keeps the ampersand escaped, so "A &amp; B" is stored as "A
                            // und B".
                            string Name = test[1].Replace("&amp;", "und");
                            string Ort = test[3];
                            string Wj = test[5];
                            // The comment is expected in the form "(Fibu MM.YYYY - MM.YYYY)" or
                            // "(Fibu MM/YYYY - MM/YYYY)". Splitting on "(Fibu ", ")" and "-" leaves
                            // the start period at index 1 and the end period at index 2.
                            // "(Fibu 01/2023 - 12/2023)", whose slashes went with the tags', gives
                            // "012023" and "122023".
                            var wjl = new string[] { "(Fibu ", ")", "-" };
                            string[] wj = Wj.Split(wjl, StringSplitOptions.None);
                            string TestVon = wj[1].Replace(" ", "");
                            // Once spaces are removed, characters 0–1 are the month and the last
                            // four the year, with or without a separator between them.
                            string VonMonat = TestVon.Substring(0, 2);
                            string VonJahr = TestVon.Substring(TestVon.Length - 4);
                            string VonTag = "01";
                            string TestBis = wj[2].Replace(" ", "");
                            string BisMonat = TestBis.Substring(0, 2);
                            string BisJahr = TestBis.Substring(TestBis.Length - 4);
                            // The fiscal year always starts on day 01. It ends on the last day of
                            // the end month, so an end of 02/2024 gives 29 and 12/2023 gives 31.
                            int BisTag = DateTime.DaysInMonth(Convert.ToInt32(BisJahr), Convert.ToInt32(BisMonat));
                            mandantenstamm.Name1 = Name;
                            mandantenstamm.Kurzbezeichnung = Name;
                            mandantenstamm.Ort = Ort;
                            mandantenstamm.WjBeginnTag = VonTag.ToString();
                            mandantenstamm.WjBeginnMonat = VonMonat.ToString();
                            mandantenstamm.WjBeginnJahr = VonJahr.ToString();
                            mandantenstamm.WjEndeTag = BisTag.ToString();
                            mandantenstamm.WjEndeMonat = BisMonat.ToString();
                            mandantenstamm.WjEndeJahr = BisJahr.ToString();
                            // Both dates are assembled as day.month.year, for example "01.01.2023"
                            // and "31.12.2023".
                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            // The original data folder recorded here is the folder of index.xml,
                            // not the folder of fib_prisum.unl.
                            mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure here shows the message and moves on. Fields already set on
                    // mandantenstamm stay as they are, and the account-range step below still
                    // runs.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                // Opening-balance and range detection. Any failure in this block is shown and
                // leaves the Skr values at their defaults.
                try //Saldenvorträge
                {
                    List<string> listeBilBk = new List<string>();
                    List<string> templisteFull = new List<string>();
                    // Only the first bil_bk.unl found is read. Without one, the whole range
                    // detection is skipped.
                    listeBilBk = Directory.EnumerateFiles(PathZeitraum, "bil_bk.unl".ToLower(), SearchOption.AllDirectories).ToList();
                    if (listeBilBk.Count > 0)
                    {
                        // rowCount is the index of the field holding the account text, and
                        // rowValue the index of the field holding the account number, in each
                        // "|"-separated line.
                        int rowCount = 5;
                        int rowValue = 3;
                        // Each of the seven values stays an empty string if no line matches its
                        // text prefix, and is passed to SkrParameter that way.
                        string temp1_Skr_BankenVon = string.Empty;
                        string temp2_Skr_Debitoren = string.Empty;
                        string temp3_Skr_GeldtransitVon = string.Empty;
                        string temp4_Skr_KasseVon = string.Empty;
                        string temp5_Skr_SV_Edv = string.Empty;
                        string temp6_Skr_SV_SachKre = string.Empty;
                        string temp7_Skr_Kreditoren = string.Empty;
                        templisteFull = File.ReadAllLines(listeBilBk[0], encoding).ToList();
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            // Each of the seven loops finds the first line whose text field, with
                            // quotes removed and lowercased, starts with a given prefix. It takes
                            // that line's number field and stops. A line with fewer than six
                            // fields makes ElementAt throw, which ends the whole block in the
                            // catch below.
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                temp1_Skr_BankenVon = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                // Round-tripping through Int64 drops leading zeros, so "0001200"
                                // becomes "1200". A non-numeric value throws and ends the block.
                                temp1_Skr_BankenVon = Convert.ToString(Convert.ToInt64(temp1_Skr_BankenVon));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                temp2_Skr_Debitoren = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp2_Skr_Debitoren = Convert.ToString(Convert.ToInt64(temp2_Skr_Debitoren));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                temp3_Skr_GeldtransitVon = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp3_Skr_GeldtransitVon = Convert.ToString(Convert.ToInt64(temp3_Skr_GeldtransitVon));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                temp4_Skr_KasseVon = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp4_Skr_KasseVon = Convert.ToString(Convert.ToInt64(temp4_Skr_KasseVon));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                temp5_Skr_SV_Edv = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp5_Skr_SV_Edv = Convert.ToString(Convert.ToInt64(temp5_Skr_SV_Edv));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            // This prefix contains "ä", so it only matches if the file really is
                            // in the 1252 code page set in encoding.
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                temp6_Skr_SV_SachKre = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp6_Skr_SV_SachKre = Convert.ToString(Convert.ToInt64(temp6_Skr_SV_SachKre));
                                break;
                            }
                        }
                        for (int i = 0; i < templisteFull.Count; i++)
                        {
                            if (templisteFull[i].Split('|').ElementAt(rowCount).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                temp7_Skr_Kreditoren = templisteFull[i].Split('|').ElementAt(rowValue).Replace("\"", string.Empty);
                                temp7_Skr_Kreditoren = Convert.ToString(Convert.ToInt64(temp7_Skr_Kreditoren));
                                break;
                            }
                        }
                        // All seven detected values, including the empty ones, go to SkrParameter
                        // in one call.
                        mandantenstamm.SkrParameter(mandantenstamm, temp1_Skr_BankenVon, temp2_Skr_Debitoren, temp3_Skr_GeldtransitVon, temp4_Skr_KasseVon, temp5_Skr_SV_Edv, temp6_Skr_SV_SachKre, temp7_Skr_Kreditoren);
                        double dtest;
                        // If LaengeSachkonten holds a number, the personal account length is set
                        // one longer, with a floor of 4 and 5. For example, "6" gives 6 and 7, and
                        // "3" is raised to 4 and 5.
                        if (double.TryParse(mandantenstamm.LaengeSachkonten, out dtest))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                            mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                            mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                            if (Convert.ToInt32(mandantenstamm.LaengeSachkonten) < 4)
                            {
                                mandantenstamm.LaengeSachkonten = "4";
                                mandantenstamm.LaengePersonenkonten = "5";
                            }
                        }
                        // These lists are local, so clearing them only releases the read lines
                        // early.
                        listeBilBk.Clear();
                        templisteFull.Clear();
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the detection above leaves the Skr values as they were before
                    // this block.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
            // Runs on every path that did not return early, including a failed manual check whose
            // ErrorResult was not "OK". Any dtb_mandant2.csv files found are handed to
            // MandantenstammGespeichert.
            List<string> liste_fileStatistik = new List<string>();
            liste_fileStatistik = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (liste_fileStatistik.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, liste_fileStatistik);
            }
            list.Add(mandantenstamm);
            return list;
        }

        /// <summary>
        /// Returns true only if ProviderName equals "BAB" exactly, comparison being case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool erkannt = false;
            var test = EmbeddedProvider();
            foreach (string item in test)
            {
                if (item == ProviderName)
                {
                    erkannt = true;
                    break;
                }
            }
            return erkannt;
        }

        /// <summary>
        /// Entry point of the import. The loop finds the files, and the steps then run in this
        /// order: account master data, then postings, then balance lists. Saldenlisten looks up
        /// names in ListeStammSachkonten, so it relies on Kontenstamm having run before it.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo fi;
            string fileKonten = string.Empty;
            string fileBuchungsSaetze = fileKonten;
            string fileSaldenliste = fileKonten;
            // If several files of the same name exist below the import path, the last one
            // enumerated is used.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.unl", SearchOption.AllDirectories))
            {
                fi = new FileInfo(item);
                var fileCase = fi.Name.ToLower();
                if (fileCase.Equals("fib_prisum.unl")) //Konten                    
                {
                    // fib_prisum.unl is the source both of the account master data and of the
                    // postings. fileKonten is set whenever the file is found, so Kontenstamm runs
                    // whenever the file exists.
                    fileBuchungsSaetze = fi.FullName;
                    fileKonten = fi.FullName;
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren) //wie wird Einlesevorgang gesteuert 1. Konto 2. Buchungssatz
                    {
                        fileKonten = fi.FullName;
                    }
                }
                else if (fileCase.Contains("bil_bk.unl") && faktoren.Chk_Saldenlisten) //Saldenliste
                {
                    fileSaldenliste = fi.FullName;
                }
            }
            if (!string.IsNullOrEmpty(fileKonten))
            {
                Kontenstamm(fileKonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Aufbereitung_Buchungssatz chooses where postings come from. 0 converts the
            // individual posting rows of fib_prisum.unl. 1 synthesises postings from the balance
            // list. Any other value creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(fileBuchungsSaetze))
                {
                    Buchungssaetze(fileBuchungsSaetze, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(fileSaldenliste))
                {
                    Buchungen_Saldenliste(fileSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            // Balance lists are read whenever the file was taken, independent of the posting mode.
            if (!string.IsNullOrEmpty(fileSaldenliste))
            {
                Saldenlisten(fileSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // Also shown when bil_bk.unl exists but the balance lists option is off, because
                // the file is then never taken.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Converts each bil_bk.unl row into a Saldo dated at the fiscal year end, with the
        /// clearing account as offset. The fields used are 3 for the account, 4 for the company
        /// code, 12 for the opening balance, 14 for the debit movement and 16 for the credit
        /// movement. After the loop the list is sorted by account number.
        /// </summary>
        private void Saldenlisten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Stammdaten = Faktoren.PrepareData(path, new string[] { "|" }, encoding);
            int z = 0;
            foreach (var item in Liste_Stammdaten)
            {
                Saldo saldoSachkonten = new Saldo();
                try
                {
                    saldoSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldoSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldoSachkonten.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldoSachkonten.TypKonto = "S";
                    saldoSachkonten.AltKonto = item[3].Replace("\"", "");
                    saldoSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldoSachkonten.AltKonto, faktoren.KrWechselAktiv);
                    // A converted number such as "1200.01" carries a sub-account after the dot.
                    // The balance keeps only "1200".
                    string[] tempKonto = saldoSachkonten.KONTO.Split('.');
                    if (tempKonto.Length > 1)
                    {
                        saldoSachkonten.KONTO = tempKonto[0];
                    }
                    saldoSachkonten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldoSachkonten.KONTO), saldoSachkonten.AltKonto, faktoren);
                    saldoSachkonten.BuKr = Convert.ToInt32(item[4].Replace("\"", ""));
                    // Rows of any company code other than 0 are dropped. The account conversion
                    // above has already run for them.
                    if (saldoSachkonten.BuKr > 0) { continue; }
                    saldoSachkonten.EbSaldo = Convert.ToDouble(item[12].Replace("\"", ""));
                    // The opening balance is split by sign, and the credit side is stored as a
                    // positive value. A balance of -250.5 sets EbHaben to 250.5; a balance of 300
                    // sets EbSoll to 300.
                    if (saldoSachkonten.EbSaldo < 0)
                    {
                        saldoSachkonten.EbHaben = saldoSachkonten.EbSaldo * -1;
                    }
                    else
                    {
                        saldoSachkonten.EbSoll = saldoSachkonten.EbSaldo;
                    }
                    saldoSachkonten.JvkzSoll = Convert.ToDouble(item[14].Replace("\"", ""));
                    saldoSachkonten.JvkZHaben = Convert.ToDouble(item[16].Replace("\"", ""));
                    saldoSachkonten.SaldoLetzterMonat(Convert.ToDouble(item[14].Replace("\"", "")), Convert.ToDouble(item[16].Replace("\"", "")), faktoren);
                    // Movement is debit minus credit, and the end balance is opening balance plus
                    // movement, both rounded to 2 places. For example, EbSaldo 1000, JvkzSoll 300
                    // and JvkZHaben 120.5 give JahrBewegung 179.5 and EndSaldo 1179.5.
                    saldoSachkonten.JahrBewegung = Math.Round(saldoSachkonten.JvkzSoll - saldoSachkonten.JvkZHaben, 2);
                    saldoSachkonten.EndSaldo = Math.Round(saldoSachkonten.EbSaldo + saldoSachkonten.JahrBewegung, 2);

                    // The name is taken from the general ledger master list built by Kontenstamm.
                    // The loop runs through the whole list, so the last entry with the same number
                    // sets the name. Without a match, BEZEICHNUNG is left unset.
                    if (thirdPartyProvidersImport.ListeStammSachkonten.Count > 0)
                    {
                        for (int y = 0; y < thirdPartyProvidersImport.ListeStammSachkonten.Count; y++)
                        {
                            if (saldoSachkonten.KONTO == thirdPartyProvidersImport.ListeStammSachkonten[y].KONTO)
                            {
                                saldoSachkonten.BEZEICHNUNG = thirdPartyProvidersImport.ListeStammSachkonten[y].KURZBEZ;
                                continue;
                            }
                        }
                    }
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldoSachkonten);
                }
                catch (Exception ex)
                {
                    if (saldoSachkonten.ErrorResult(ex, z).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Stammdaten.Clear();

            #region //sortieren nach content
            try
            {
                // A KONTO that is not a whole number makes the sort throw. The message is shown
                // and the list stays in read order.
                var query = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(SaldenSachkonten => Convert.ToInt64(SaldenSachkonten.KONTO));
                thirdPartyProvidersImport.ListeSaldenSachkonten = query.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Saldenlisten");
            }
            #endregion
        }

        /// <summary>
        /// Builds the account master lists from the posting rows. Every row names an account (field
        /// 11, name in field 12) and an offset account (field 16, name in field 17), and each is
        /// classified separately. Because every posting adds its accounts again, the lists are
        /// sorted and reduced to one entry per number at the end.
        /// </summary>
        private void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Stammdaten = GetBuchungen(path);
            int j = 0;
            foreach (var item in Liste_Stammdaten)
            {
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    var Test = item[11].Replace("\"", "");
                    // An old number counts as a general ledger account if, multiplied by
                    // Multiplikator_Sachkonten, it stays below the first new debtor number. With
                    // multiplier 10 and debtors from 100000, old account 4400 gives 44000 and is a
                    // general ledger account.
                    if (Convert.ToInt64(Test) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        sachkonto.AltKonto = Test;
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Test, faktoren.KrWechselAktiv);
                        sachkonto.KURZBEZ = item[12].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = item[12].Replace("\"", "");
                        // A converted number with a dot holds a sub-account. "1200.5" becomes
                        // account "1200" plus an Unterkonto built from "5" and the name, and the
                        // name then moves off the general ledger account. The Unterkonto is only
                        // kept if it comes back marked "UK".
                        string[] tempKonto = sachkonto.KONTO.Split('.');
                        if (tempKonto.Length > 1)
                        {
                            sachkonto.KONTO = tempKonto[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, tempKonto[1], sachkonto.BEZEICHNUNG, tempKonto[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        sachkonto.KONTO = sachkonto.KONTO;
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }

                    }
                    else
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        personenkonto.AltKonto = Test;
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Test, faktoren.KrWechselAktiv);
                        // Personal accounts are multiplied only for multipliers above 1. With
                        // multiplier 10, converted number 12345 becomes 123450.
                        if (faktoren.Multiplikator_Personenkonten > 1) { personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                        // A personal account outside the new range from first debtor to last
                        // creditor opens a dialog. OK records it in the shared hint list and moves
                        // on to the next row, so the offset account of that row is not read. Any
                        // other answer ends the method without sorting.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                        personenkonto.KURZBEZ = item[12].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = item[12].Replace("\"", "");
                        // Only numbers above the last general ledger number are stored. Below the
                        // first creditor number they become debtors, otherwise creditors. A number
                        // in range but not above the general ledger end is not added to either
                        // list.
                        if (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                            {
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            }
                            else
                            {
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            }
                        }
                    }
                    // Field 16 is the offset account. It gets objects of its own, so an account
                    // and an offset account that are both general ledger accounts are both kept.
                    sachkonto = new Sachkonto();
                    unterkonto = new Unterkonto();
                    personenkonto = new Personenkonto();
                    // The offset account goes through the same classification, with its name from
                    // field 17.
                    var Test2 = item[16].Replace("\"", "");
                    if (Convert.ToInt64(Test2) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        sachkonto.AltKonto = Test2;
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Test2, faktoren.KrWechselAktiv);
                        sachkonto.KURZBEZ = item[17].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = item[17].Replace("\"", "");
                        string[] tempKonto = sachkonto.KONTO.Split('.');
                        if (tempKonto.Length > 1)
                        {
                            sachkonto.KONTO = tempKonto[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, tempKonto[1], sachkonto.BEZEICHNUNG, tempKonto[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }


                    }
                    else
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        personenkonto.AltKonto = Test2;
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Test2, faktoren.KrWechselAktiv);
                        if (faktoren.Multiplikator_Personenkonten > 1) { personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                        personenkonto.KURZBEZ = item[17].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = item[17].Replace("\"", "");
                        if (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                            {
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            }
                            else
                            {
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    if (sachkonto.ErrorResult(ex, j).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }



            // The list is sorted first, then grouped by number keeping the first entry of each
            // group. LINQ's group by yields groups in the order their keys first appear, so the
            // reduced list stays sorted.
            try //sortieren nach content
            {
                var query = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonto => Convert.ToInt64(StammSachkonto.KONTO));
                thirdPartyProvidersImport.ListeStammSachkonten = query.ToList();

                IEnumerable<Sachkonto> tempListe = from x in thirdPartyProvidersImport.ListeStammSachkonten
                                                   group x by x.KONTO into y
                                                   select y.First();
                thirdPartyProvidersImport.ListeStammSachkonten = tempListe.ToList();

                var queryUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = queryUnterkonten.ToList();

                IEnumerable<Unterkonto> tempListeUnterkonten = from x in thirdPartyProvidersImport.ListeStammUnterkonten
                                                               group x by x.KONTO into y
                                                               select y.First();
                thirdPartyProvidersImport.ListeStammUnterkonten = tempListeUnterkonten.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");

            }
            // Personal accounts are sorted in a try of their own, so a failure here does not undo
            // the general ledger result above.
            try
            {
                var query1 = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = query1.ToList();

                var query2 = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = query2.ToList();

                IEnumerable<Personenkonto> tempListe1 = from x in thirdPartyProvidersImport.ListeStammDebitoren
                                                        group x by x.KONTO into y
                                                        select y.First();
                thirdPartyProvidersImport.ListeStammDebitoren = tempListe1.ToList();

                IEnumerable<Personenkonto> tempListe2 = from x in thirdPartyProvidersImport.ListeStammKreditoren
                                                        group x by x.KONTO into y
                                                        select y.First();
                thirdPartyProvidersImport.ListeStammKreditoren = tempListe2.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Personenkonten");
            }

        }

        /// <summary>
        /// Converts each fib_prisum.unl row into up to three postings. The main posting always
        /// comes first; a second posting is added when field 20 is not 0, and a third when field 25
        /// is not 0. Rows on skipped accounts, with rejected accounts or with an amount of 0
        /// produce none.
        /// </summary>
        private void Buchungssaetze(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Stammdaten = GetBuchungen(path);
            int i = 0;
            foreach (var item in Liste_Stammdaten)
            {
                // Counts rows from 1, so ErrorResult can name the failing row.
                i++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                    buchung.BUCHUNGSKREIS = 0;
                    // The posting date is the first day of the month in field 3 of the year in
                    // field 5. Month "03" and year "2023" give "01.03.2023".
                    buchung.BUCHUNGSDATUMTAG = "01." + item[3] + "." + item[5];
                    buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGDATUM = item[7].Replace("\"", "");
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BELEGNR = item[9].Replace("\"", "");
                    buchung.BELEGNR2 = item[10].Replace("\"", "");
                    buchung.AltKonto = item[11].Replace("\"", "");
                    // Parsing through double normalises the old number, so "001200" is compared
                    // and stored as "1200".
                    double dtest = 0;
                    if (double.TryParse(buchung.AltKonto, out dtest))
                    {
                        buchung.AltKonto = dtest.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out dtest))
                    {
                        // Numeric old accounts are checked against the skip list in their Int64
                        // form. A skipped row produces no posting at all.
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
                    // Runs after AltKonto is set. A rejected account puts the posting into the
                    // shared hint list and skips the row.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // Fields 13 and 18 hold the debit and credit amounts, and field 36 the amount
                    // as entered. Field 37 is the reversal flag that sets the sign below.
                    buchung.BetragSoll = Convert.ToDouble(item[13].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(item[18].Replace("\"", ""));
                    buchung.BetragEingegeben = Convert.ToDouble(item[36].Replace("\"", ""));
                    buchung.GeneralumkehrGU = item[37].Replace("\"", "");


                    // Flag 0 keeps the entered amount. Flag 1 negates it, unless the offset name
                    // in field 17 contains "§ 13b Abs. 1"; so 500 with flag 1 becomes -500. Other
                    // flag values set no amount in this switch.
                    switch (Convert.ToInt64(buchung.GeneralumkehrGU))
                    {
                        case 0:
                            {
                                buchung.BETRAG = Convert.ToDouble(item[36].Replace("\"", ""));
                            }
                            break;
                        case 1:
                            {
                                if (item[17].Contains("§ 13b Abs. 1"))
                                {
                                    buchung.BETRAG = Convert.ToDouble(item[36].Replace("\"", ""));
                                }
                                else
                                {
                                    buchung.BETRAG = Convert.ToDouble(item[36].Replace("\"", "")) * -1;
                                }
                            }
                            break;
                    }
                    // Postings whose amount ends up 0 are dropped after the account checks.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    buchung.BUCHUNGSTEXT = item[15].Replace("\"", "").Replace(";", "-");
                    GhostCharClean(buchung.BUCHUNGSTEXT);
                    buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \u001A ", "");

                    buchung.BUCH_USTID = item[35].Replace("\"", "");
                    // The offset account is normalised and checked the same way as the account,
                    // and a rejection also goes to the hint list.
                    buchung.AltGegenkonto = item[16].Replace("\"", "");
                    if (double.TryParse(buchung.AltGegenkonto, out dtest))
                    {
                        buchung.AltGegenkonto = dtest.ToString();
                    }
                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // Free fields copy raw columns: 2 from field 22, 3 from 23, 10 from 24, 11
                    // from 20, 12 from 29, 13 from 30 and 14 from 25. The numeric ones go through
                    // double, so "0010" is stored as "10".
                    buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(item[22].Replace("\"", "")));
                    buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(item[23].Replace("\"", "")));
                    buchung.BU_FREIESFELD10 = item[24].Replace("\"", "");
                    buchung.BU_FREIESFELD11 = item[20].Replace("\"", "");
                    buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(item[29].Replace("\"", "")));
                    buchung.BU_FREIESFELD13 = item[30].Replace("\"", "");
                    buchung.BU_FREIESFELD14 = item[25].Replace("\"", "");
                    buchung.KennungEB = item[34].Replace("\"", "");
                    // Rows marked "J" in field 34 get key 7; all others get 4.
                    // Buchungen_Saldenliste uses the same two keys, 7 for opening balances and 4
                    // for movements.
                    if (buchung.KennungEB == "J")
                    {
                        buchung.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }
                    // Both old numbers are converted to Int64 here, so a non-numeric old account
                    // fails the row before the posting is added.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    //2.Satz Kost2
                    if (Convert.ToInt64(buchung.BU_FREIESFELD11) != 0) //Achtung sein kann nur G oder H gefüllt sein, deshalb BU_FREIESFELD11, sonst BU_FREIESFELD13
                    {
                        // Second posting for the cost object in field 20, which is copied to
                        // BU_FREIESFELD11 above. Its account is field 20 and its amount is field
                        // 23. Field 24 sets the sign: "S" keeps it, "H" negates it, and any other
                        // value keeps it without setting an offset account.
                        buchung = new Buchung();
                        buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                        buchung.BUCHUNGSKREIS = 0;
                        buchung.BUCHUNGSDATUMTAG = "01." + item[3] + "." + item[5];
                        buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.AltKonto = item[20].Replace("\"", "");
                        buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[20].Replace("\"", ""), faktoren.KrWechselAktiv);
                        // A sub-account after the dot is resolved by UnterkontoBuchungErmitteln,
                        // and the main number is taken from the Unterkonto.
                        string[] tempKonto = buchung.KONTO.Split('.');
                        if (tempKonto.Length > 1)
                        {
                            unterkonto.UnterkontoBuchungErmitteln(tempKonto[0], tempKonto[1]);
                            buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                            buchung.KONTO = unterkonto.KONTO;
                        }
                        buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);
                        buchung.BELEGNR = item[9].Replace("\"", "");
                        string tempSoll_Haben = item[14].Replace("\"", "");
                        string tempSoll_Haben_KoSt1 = item[19].Replace("\"", "");
                        string tempSoll_Haben_KoSt2 = item[24].Replace("\"", "");
                        string tempHabenOrig = item[27].Replace("\"", "");

                        switch (tempSoll_Haben_KoSt2)
                        {
                            case "S":
                                buchung.BETRAG = Convert.ToDouble(item[23].Replace("\"", ""));
                                switch (tempSoll_Haben)
                                {
                                    case "S":
                                        // With field 14 "S", a 0 in field 27 makes the main
                                        // account (field 11) the offset; any other value makes it
                                        // the offset account in field 16. Field 14 "H" always uses
                                        // field 16.
                                        if (Convert.ToDouble(tempHabenOrig) == 0)
                                        {
                                            buchung.AltGegenkonto = item[11].Replace("\"", "");
                                            buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[11].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        }
                                        else
                                        {
                                            buchung.AltGegenkonto = item[16].Replace("\"", "");
                                            buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        }
                                        // A sub-account part of the offset account is kept in
                                        // UKONTO_GKONTO, and only the main number is used as
                                        // GEGENKONTO.
                                        tempKonto = buchung.GEGENKONTO.Split('.');
                                        if (tempKonto.Length > 1)
                                        {
                                            unterkonto.UKTO_KONTONR = tempKonto[1];
                                            buchung.GEGENKONTO = tempKonto[0];
                                            buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                        }

                                        buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                        break;
                                    case "H":
                                        buchung.AltGegenkonto = item[16].Replace("\"", "");
                                        buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        tempKonto = buchung.GEGENKONTO.Split('.');
                                        if (tempKonto.Length > 1)
                                        {
                                            unterkonto.UKTO_KONTONR = tempKonto[1];
                                            buchung.GEGENKONTO = tempKonto[0];
                                            buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                        }
                                        buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                        break;
                                }
                                break;
                            case "H":
                                buchung.BETRAG = Convert.ToDouble(item[23].Replace("\"", "")) * -1;
                                // For a credit cost-object amount, field 19 chooses the offset in
                                // place of field 14, using the same rules as above.
                                switch (tempSoll_Haben_KoSt1)
                                {
                                    case "S":
                                        if (Convert.ToDouble(tempHabenOrig) == 0)
                                        {
                                            buchung.AltGegenkonto = item[11].Replace("\"", "");
                                            buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[11].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        }
                                        else
                                        {
                                            buchung.AltGegenkonto = item[16].Replace("\"", "");
                                            buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        }
                                        tempKonto = buchung.GEGENKONTO.Split('.');
                                        if (tempKonto.Length > 1)
                                        {
                                            unterkonto.UKTO_KONTONR = tempKonto[1];
                                            buchung.GEGENKONTO = tempKonto[0];
                                            buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                        }
                                        buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                        break;
                                    case "H":
                                        buchung.AltGegenkonto = item[16].Replace("\"", "");
                                        buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                        tempKonto = buchung.GEGENKONTO.Split('.');
                                        if (tempKonto.Length > 1)
                                        {
                                            unterkonto.UKTO_KONTONR = tempKonto[1];
                                            buchung.GEGENKONTO = tempKonto[0];
                                            buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                        }
                                        buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                        break;
                                }
                                break;
                            default:
                                buchung.BETRAG = Convert.ToDouble(item[23].Replace("\"", ""));
                                break;
                        }
                        buchung.BUCHUNGSTEXT = item[15].Replace("\"", "");
                        GhostCharClean(buchung.BUCHUNGSTEXT);
                        buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \u001A ", "");
                        buchung.BUCH_USTID = item[35].Replace("\"", "");
                        buchung.BELEGDATUM = item[7].Replace("\"", "");
                        buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(item[22].Replace("\"", "")));
                        buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(item[23].Replace("\"", "")));
                        buchung.BU_FREIESFELD10 = item[24].Replace("\"", "");
                        buchung.BU_FREIESFELD11 = item[20].Replace("\"", "");
                        buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(item[29].Replace("\"", "")));
                        buchung.BU_FREIESFELD13 = item[30].Replace("\"", "");
                        buchung.BU_FREIESFELD14 = item[25].Replace("\"", "");
                        // Cost-object postings always use key 4, whatever the opening-balance flag
                        // says.
                        buchung.BUCHUNGSSL = "4";
                        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    }
                    //3.Satz Kost3
                    if (Convert.ToInt64(buchung.BU_FREIESFELD14) != 0)
                    {
                        // Third posting for the cost object in field 25. buchung is now either the
                        // main or the second posting, and both copy field 25 into BU_FREIESFELD14,
                        // so the condition checks field 25 in either case. Its account is field
                        // 25, its amount is field 29, and its offset account is always field 16.
                        buchung = new Buchung();
                        buchung.MANDANT = Convert.ToInt64(faktoren.Mandant_Nummer_Neu);
                        buchung.BUCHUNGSKREIS = 0;
                        buchung.BUCHUNGSDATUMTAG = "01." + item[3] + "." + item[5];
                        buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGNR = item[9].Replace("\"", "");
                        string tempSoll_Haben_KoSt3 = item[30].Replace("\"", "");


                        switch (tempSoll_Haben_KoSt3)
                        {
                            // Field 30 sets the sign: "S" keeps the amount and "H" negates it. Any
                            // other value leaves amount and accounts unset.
                            case "S":
                                buchung.BETRAG = Convert.ToDouble(item[29].Replace("\"", ""));
                                buchung.AltKonto = item[25].Replace("\"", "");
                                buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[25].Replace("\"", ""), faktoren.KrWechselAktiv);
                                string[] tempKonto = buchung.KONTO.Split('.');
                                if (tempKonto.Length > 1)
                                {
                                    unterkonto.UnterkontoBuchungErmitteln(tempKonto[0], tempKonto[1]);
                                    buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                                    buchung.KONTO = unterkonto.KONTO;
                                }
                                buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);
                                buchung.AltGegenkonto = item[16].Replace("\"", "");
                                buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                tempKonto = buchung.GEGENKONTO.Split('.');
                                if (tempKonto.Length > 1)
                                {
                                    unterkonto.UKTO_KONTONR = tempKonto[1];
                                    buchung.GEGENKONTO = tempKonto[0];
                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                }
                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                break;
                            case "H":
                                buchung.BETRAG = Convert.ToDouble(item[29].Replace("\"", "")) * -1;
                                buchung.AltKonto = item[25].Replace("\"", "");
                                buchung.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[25].Replace("\"", ""), faktoren.KrWechselAktiv);
                                tempKonto = buchung.KONTO.Split('.');
                                if (tempKonto.Length > 1)
                                {
                                    unterkonto.UnterkontoBuchungErmitteln(tempKonto[0], tempKonto[1]);
                                    buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;
                                    buchung.KONTO = unterkonto.KONTO;
                                }
                                buchung.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung.KONTO), buchung.AltKonto, faktoren);
                                buchung.AltGegenkonto = item[16].Replace("\"", "");
                                buchung.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(item[16].Replace("\"", ""), faktoren.KrWechselAktiv);
                                tempKonto = buchung.GEGENKONTO.Split('.');
                                if (tempKonto.Length > 1)
                                {
                                    unterkonto.UKTO_KONTONR = tempKonto[1];
                                    buchung.GEGENKONTO = tempKonto[0];
                                    buchung.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                }
                                buchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchung.GEGENKONTO), buchung.AltGegenkonto, faktoren);
                                break;
                        }
                        buchung.BUCHUNGSTEXT = item[15].Replace("\"", "");
                        GhostCharClean(buchung.BUCHUNGSTEXT);
                        buchung.BUCHUNGSTEXT = buchung.BUCHUNGSTEXT.Replace(" \u001A ", "");
                        buchung.BUCH_USTID = item[35].Replace("\"", "");
                        buchung.BELEGDATUM = item[7].Replace("\"", "");
                        buchung.BU_FREIESFELD2 = Convert.ToString(Convert.ToDouble(item[22].Replace("\"", "")));
                        buchung.BU_FREIESFELD3 = Convert.ToString(Convert.ToDouble(item[23].Replace("\"", "")));
                        buchung.BU_FREIESFELD10 = item[24].Replace("\"", "");
                        buchung.BU_FREIESFELD11 = item[20].Replace("\"", "");
                        buchung.BU_FREIESFELD12 = Convert.ToString(Convert.ToDouble(item[29].Replace("\"", "")));
                        buchung.BU_FREIESFELD13 = item[30].Replace("\"", "");
                        buchung.BU_FREIESFELD14 = item[25].Replace("\"", "");
                        buchung.BUCHUNGSSL = "4";
                        buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                        buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, i).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Synthesises postings from the balance list in place of individual postings. Each row can
        /// give an opening balance posting with key 7 against a carry-forward account, plus debit
        /// and credit movement postings with key 4 against the clearing account. Unlike
        /// GetBuchungen, this reads the file fresh on every call.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Liste_Stammdaten = Faktoren.PrepareData(path, new string[] { "|" }, encoding); //einlesen der Saldenliste als Buchungssaetze
            int z = 0;
            foreach (var item in Liste_Stammdaten)
            {
                Saldo saldoSachkonten = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                int BuchungsKreis = 0;
                string tempAltKonto = string.Empty;
                string tempKonto = string.Empty;
                string tempUnterkonto = string.Empty;
                try
                {
                    buchung.AltKonto = item[3].Replace("\"", string.Empty);
                    double dtest = 0;
                    if (double.TryParse(buchung.AltKonto, out dtest))
                    {
                        buchung.AltKonto = dtest.ToString();
                    }
                    bool skipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out dtest))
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
                    if (buchung.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }
                    // These copies carry the resolved account and sub-account into the new Buchung
                    // objects created below, which replace buchung.
                    tempAltKonto = buchung.AltKonto;
                    tempKonto = buchung.KONTO;
                    tempUnterkonto = buchung.UKONTO_KONTO;
                    // Rows on the three carry-forward accounts are skipped, so those accounts are
                    // never posted against themselves.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) //Saldenvortraege auch hier nicht ermitteln
                    {
                        continue;
                    }
                    // As in Saldenlisten, only company code 0 is converted.
                    saldoSachkonten.BuKr = Convert.ToInt32(item[4].Replace("\"", ""));
                    if (saldoSachkonten.BuKr > 0) { continue; }
                    saldoSachkonten.EbSaldo = Convert.ToDouble(item[12].Replace("\"", ""));
                    if (saldoSachkonten.EbSaldo != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = BuchungsKreis;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = tempAltKonto;
                        buchung.KONTO = tempKonto;
                        buchung.UKONTO_KONTO = tempUnterkonto;
                        // The carry-forward account is chosen by range. With both multipliers 1,
                        // general ledger accounts up to 9999 and debtors 10000–69999, old account
                        // 1200 goes against Sv_Sach and 12000 against Sv_Deb. Anything beyond the
                        // debtor range goes against Sv_Kred.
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
                        buchung.BETRAG = saldoSachkonten.EbSaldo;
                        // Opening balances are booked in fiscal month 1, with a document number of
                        // account, underscore and month, such as "1200_1".
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    saldoSachkonten.JvkzSoll = Convert.ToDouble(item[14].Replace("\"", ""));
                    if (saldoSachkonten.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = BuchungsKreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = tempAltKonto;
                        buchung.KONTO = tempKonto;
                        buchung.UKONTO_KONTO = tempUnterkonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = saldoSachkonten.JvkzSoll;
                        // The month comes from Saldo_LetzterMonat_WjMonat, which is passed the new
                        // posting's WjMonat. The document number is then built from account and
                        // that month.
                        buchung.WjMonat = saldoSachkonten.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    saldoSachkonten.JvkZHaben = Convert.ToDouble(item[16].Replace("\"", ""));
                    if (saldoSachkonten.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = BuchungsKreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = tempAltKonto;
                        buchung.KONTO = tempKonto;
                        buchung.UKONTO_KONTO = tempUnterkonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // Credit movement is booked negated, so 120.5 becomes -120.5.
                        buchung.BETRAG = saldoSachkonten.JvkZHaben * -1;
                        buchung.WjMonat = saldoSachkonten.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                }
                catch (Exception ex)
                {
                    // z is passed to ErrorResult to identify the row. "OK" skips it; any other
                    // answer ends the method.
                    if (buchung.ErrorResult(ex, z).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Liste_Stammdaten.Clear();
        }

        /// <summary>
        /// Removes every character that is not a word character, ".", "@" or "-". Spaces go too,
        /// and \w includes letters such as "ä", so "Miete März 2023!" becomes "MieteMärz2023". If
        /// the match takes longer than 1.5 seconds, the result is an empty string.
        /// </summary>
        private static string GhostCharClean(string buchungstext)
        {
            try
            {
                return Regex.Replace(buchungstext, @"[^\w\.@-]", "", RegexOptions.None, TimeSpan.FromSeconds(1.5));
            }
            catch (RegexMatchTimeoutException)
            {
                return string.Empty;
            }
        }
    }
}
