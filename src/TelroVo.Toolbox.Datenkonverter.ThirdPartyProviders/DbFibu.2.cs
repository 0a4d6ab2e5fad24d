/*
 * Reads a DB-Fibu CSV export for the conversion. It reads the client master data (MANDSTAM), the
 * chart of accounts (KONTPLAN), the personal accounts (PERSKONT) and the postings (BUCHBELG).
 * CanConvert and SetControls decide whether this provider applies, and
 * MandantenstammAusWirtschaftsjahr collects client data, fiscal year and account-number lengths
 * into one Mandantenstamm. DatenEinlesen then fills the import lists in a fixed order.
 * Verdichtungskonten runs first, because it fills Dict_Verdichtung, which Personenkonten reads,
 * and the skip-account table, which Buchungen reads. The parsed posting file is cached in
 * listeBuchungen, so Verdichtungskonten and Buchungen share the same rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.IO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class DbFibu : IThirdPartyProvider
    {
        /// <summary>
        /// Windows code page 1252 is the default for every read in this class, whether by
        /// File.ReadAllLines or Faktoren.PrepareData; callers may replace it before reading.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// Fixed preparation mode. It matches Buchungen, where every posting that is not an
        /// opening-balance entry gets faktoren.Neu_Skr_VerrechnungsKonto as its counter account.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }


        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// From here on the flags are fixed answers, not settings. Postings, debtors, creditors,
        /// general ledger and G/L accounts are enabled and checked. The client box is checked but
        /// disabled. Asset accounting, open-item and balance lists, document preparation and all
        /// prefix options are off, and the prefix values are 0.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return true; }
        }
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }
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
            get { return false; }
        }
        public bool Praefix_Freischalten
        {
            get { return false; }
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
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 0; }
        }
        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 0; }
        }
        /// <summary>
        /// Without an override, ToString gives the full type name with its namespace; the methods
        /// below keep only the part after the last dot ("DbFibu") as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths contain file names with all four parts mandstam,
        /// buchbelg, perskont and kontplan, compared in lower case; one name may satisfy several
        /// parts. An empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string mandstam = "mandstam";
            string buchbelg = "buchbelg";
            string perskont = "perskont";
            string kontplan = "kontplan";
            bool b_mandstam = false;
            bool b_buchbelg = false;
            bool b_perskont = false;
            bool b_kontplan = false;

            foreach (var item in FremdanbieterInfos)
            {
                FileInfo info = new FileInfo(item);

                // Only FileInfo.Name is tested, so folder names in the path never count. For
                // example, "C:\Export\MANDSTAM.CSV" becomes "mandstam.csv" and matches.
                if (info.Name.ToLower().Contains(mandstam))
                {
                    b_mandstam = true;
                }
                if (info.Name.ToLower().Contains(buchbelg))
                {
                    b_buchbelg = true;
                }
                if (info.Name.ToLower().Contains(kontplan))
                {
                    b_kontplan = true;
                }
                if (info.Name.ToLower().Contains(perskont))
                {
                    b_perskont = true;
                }
            }
            return (b_buchbelg && b_mandstam && b_perskont && b_kontplan);

        }
        /// <summary>
        /// The single provider name this class answers for in SetControls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "DB-Fibu" };
        }
        /// <summary>
        /// Returns true only for an exact, case-sensitive match with "DB-Fibu"; any other name,
        /// including "db-fibu", gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Result = false;
            List<string> Providers = EmbeddedProvider();
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    Result = true;
                    break;
                }
            }
            return Result;
        }
        /// <summary>
        /// Cache of the parsed posting rows. The first GetBuchungen call fills it from its path,
        /// and every later call returns the same list, whatever path it passes.
        /// </summary>
        List<string[]> listeBuchungen;
        private List<string[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null)
            {
                listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" },encoding);
            }
            return listeBuchungen;
        }
        /// <summary>
        /// Builds a single Mandantenstamm and always returns it as a one-element list. An empty
        /// Mandantennummer marks an early stop on a failed check. Every section after the year
        /// check catches its own exceptions, so a bad file leaves its fields unset and does not
        /// stop the later sections.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Liste = new List<Mandantenstamm>();

            FileInfo fileInfo;
            string path;
            List<string> DatenAusZeitraum = new List<string>();

            // This one object gathers every result below and is the only element ever added to
            // Liste.
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            //  #########################================   Manuelle Prüfung
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // When the check failed and the user does not confirm with OK, control skips the else
            // branch and falls through to the final Add. Mandantenstamm is then returned with
            // Result false and its Mandantennummer unchanged.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName) == DialogResult.OK)
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }
            }
            else
            {
                // #####################################################   Jahr 
                List<string> jahr = new List<string>();
                jahr = Directory.EnumerateFiles(PathZeitraum, "mandstam*.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one MANDSTAM file anywhere below PathZeitraum means several years were
                // supplied, so the method stops with Result false. With no file, the method goes
                // on and the master fields stay empty.
                if (jahr.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(jahr.Count, NameDerKlasse.Split(new char[] { '.' }).Last());
                    jahr.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Liste.Add(mandantenstamm);
                    return Liste;
                }

                // ##################################################### mandantenstamm
                try
                {
                    // After the count check, this loop runs at most once.
                    foreach (var item in Directory.EnumerateFiles(PathZeitraum, "MANDSTAM*.csv", SearchOption.AllDirectories))
                    {
                        fileInfo = new FileInfo(item);
                        path = fileInfo.FullName;
                        try
                        {
                            DatenAusZeitraum = File.ReadAllLines(path,encoding).ToList();
                            // Each master value sits at a fixed row, and its value is in the
                            // second column with the quotes removed. The rows used are 0 short
                            // name, 3 VAT ID, 4 tax number, 5/6 names, 7 city, 8 postcode, 9
                            // street, 11 phone, 17 tax office, 18 currency and 21 chart of
                            // accounts.
                            mandantenstamm.Kurzbezeichnung = DatenAusZeitraum[0].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Name1 = DatenAusZeitraum[5].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Name2 = DatenAusZeitraum[6].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.UstID = DatenAusZeitraum[3].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Strasse = DatenAusZeitraum[9].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Plz = DatenAusZeitraum[8].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Ort = DatenAusZeitraum[7].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.Telefon1 = DatenAusZeitraum[11].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            mandantenstamm.FinanzamtNummer = DatenAusZeitraum[17].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);
                            // The slashes are removed from the tax number, so "12/345/67890"
                            // becomes "1234567890".
                            mandantenstamm.SteuerNummer = DatenAusZeitraum[4].Split(new char[] { ';' }).ElementAt(1).Replace("\"", "").Replace("/", string.Empty);
                            try
                            {
                                // Converting to int and back drops leading zeros, so "03" becomes
                                // "3". A value that is not a number leaves SKR and SkrArt
                                // unchanged and raises no error.
                                mandantenstamm.SKR = Convert.ToInt32(DatenAusZeitraum[21].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty)).ToString();
                                mandantenstamm.SkrArt = "angeliefert";
                            }
                            catch (Exception)
                            {
                            }

                            // Rows 1 and 2 hold dates that start with yyyyMM. Only year and month
                            // are taken, and the day is fixed: "20230101" gives WjBeginn
                            // "01.01.2023".
                            mandantenstamm.WjBeginnTag = "01";
                            mandantenstamm.WjBeginnMonat = DatenAusZeitraum[1].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).Substring(4, 2);
                            mandantenstamm.WjBeginnJahr = DatenAusZeitraum[1].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).Substring(0, 4);
                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                            // The fiscal-year end day is the last day of the month row 2 holds;
                            // "20231231" gives "31.12.2023".
                            mandantenstamm.WjEndeMonat = DatenAusZeitraum[2].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).Substring(4, 2);
                            mandantenstamm.WjEndeJahr = DatenAusZeitraum[2].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).Substring(0, 4);
                            mandantenstamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandantenstamm.WjEndeJahr), Convert.ToInt32(mandantenstamm.WjEndeMonat)).ToString();
                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                            mandantenstamm.Hauswaehrung = DatenAusZeitraum[18].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty);

                            // PathOriginalFibu is the folder of the master file, not the file
                            // itself.
                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split(new char[] { '.' }).Last();

                        }
                        catch (Exception a)
                        {
                            // A failure shows its message and keeps every field that was assigned
                            // before the failing row.
                            MessageBox.Show(a.Message, "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }

                }
                catch (Exception a)
                {
                    MessageBox.Show(a.Message);
                }

                // ##################################################### SKR-Länge
                try
                {
                    List<string> kontenplan = new List<string>();
                    List<string> kontenplan_daten = new List<string>();

                    string kassenEkonto = string.Empty;
                    string handelswareneinkauf = string.Empty;
                    string edv = string.Empty;
                    string kassenKonto = string.Empty;
                    string rechnungsabgrenzung = string.Empty;
                    string rohstoffe = string.Empty;
                    string handelswarenEKonto = string.Empty;



                    // Only the first KONTPLAN file found is read. Column 0 holds the account
                    // number and column 2 the description.
                    kontenplan = Directory.EnumerateFiles(PathZeitraum, "kontplan*.csv".ToLower(), SearchOption.AllDirectories).ToList();

                    if (kontenplan.Count > 0)
                    {
                        kontenplan_daten = File.ReadAllLines(kontenplan[0], encoding).ToList();

                        for (int i = 0; i < kontenplan_daten.Count; i++)
                        {
                            // The first account whose description starts with "kasse", in any
                            // case, gives the cash account. A row with fewer than three columns
                            // throws here and ends the whole section without a message.
                            if (kontenplan_daten[i].Split(new char[] { ';' }).ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                // The "S" is removed and the number parsed as Int64, which drops
                                // leading zeros, and then its first four digits are kept. "01000"
                                // becomes 1000, which becomes "1000", and "10000000" becomes
                                // "1000". A number with fewer than four digits throws and ends the
                                // section.
                                kassenKonto = kontenplan_daten[i].Split(new char[] { ';' }).ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                kassenKonto = Convert.ToString(Convert.ToInt64(kassenKonto)).Substring(0, 4);
                                break;
                            }
                        }

                        for (int i = 0; i < kontenplan_daten.Count; i++)
                        {
                            // The EDV account is found the same way.
                            if (kontenplan_daten[i].Split(new char[] { ';' }).ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                edv = kontenplan_daten[i].Split(new char[] { ';' }).ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                edv = Convert.ToString(Convert.ToInt64(edv)).Substring(0, 4);
                                break;
                            }
                        }

                        // Only the cash and EDV account numbers are filled; the other five
                        // arguments are always passed as empty strings.
                        mandantenstamm.SkrParameter(mandantenstamm, kassenEkonto, handelswareneinkauf, rechnungsabgrenzung, kassenKonto, edv, rohstoffe, handelswarenEKonto);

                    }
                    // The label "auf 4 gekürzt" matches Sachkonten and Buchungen, which also cut
                    // G/L account numbers to their first four characters.
                    if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                    {
                        mandantenstamm.Art_Laenge_Sachkonten = "auf 4 gekürzt";
                    }
                    kontenplan.Clear();
                    kontenplan_daten.Clear();
                }
                catch (Exception)
                {
                }

                // ##################################################### Personenkontos
                try
                {
                    List<string> persKontos = new List<string>();
                    List<string> konto_ = new List<string>();

                    string person = string.Empty;
                    string verrKonto = string.Empty;
                    string dk = string.Empty;
                    List<int> allKontoLaenge = new List<int>();
                    List<int> dKontoLaenge = new List<int>();
                    List<int> kKontoLaenge = new List<int>();


                    // Personal accounts: column 0 holds the number and column 1 the type.
                    persKontos = Directory.EnumerateFiles(PathZeitraum, "perskont*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (persKontos.Count > 0)
                    {
                        konto_ = File.ReadAllLines(persKontos[0], encoding).ToList();

                        for (int i = 0; i < konto_.Count; i++)
                        {
                            string konto = konto_[i].Split(new char[] { ';' }).ElementAt(0).Replace("\"", string.Empty);

                            // Parsing as double drops leading zeros before the length is counted,
                            // so "0010001" counts as 5 digits.
                            if (Double.TryParse(konto, out double doubleValue))
                            {
                                konto = doubleValue.ToString();
                            }

                            // Type "d", in any case, counts as a debtor length; every other type
                            // counts as a creditor length. All lengths also go into the combined
                            // list.
                            if (konto_[i].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("d"))
                            {
                                dKontoLaenge.Add(konto.Length);
                            }
                            else
                            {
                                kKontoLaenge.Add(konto.Length);
                            }
                            allKontoLaenge.Add(konto.Length);
                        }
                        // When Result is false after Personen_Laengen, the method returns at once
                        // with an empty Mandantennummer, and the period file below is never read.
                        mandantenstamm.Personen_Laengen(mandantenstamm, dKontoLaenge, kKontoLaenge, allKontoLaenge);
                        if (!mandantenstamm.Result)
                        {
                            mandantenstamm.Mandantennummer = string.Empty;
                            Liste.Add(mandantenstamm);
                            return Liste;
                        }
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                        {
                            mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                        }
                        persKontos.Clear();
                        konto_.Clear();
                        allKontoLaenge.Clear();
                    }
                }
                catch (Exception a)
                {
                    MessageBox.Show(a.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                // #####################################################  Zeiträume

                List<string> PathWJ;
                // The file name must match dtb_mandant2.csv exactly; MandantenstammGespeichert
                // runs only when at least one such file exists.
                PathWJ = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (PathWJ.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, PathWJ);
                }



            }
            Liste.Add(mandantenstamm);
            return Liste;
        }
        /// <summary>
        /// Picks the export files by name and runs the readers in the order Verdichtungskonten,
        /// Sachkonten, Personenkonten, Buchungen. Personenkonten relies on the collective-account
        /// map and Buchungen on the skip accounts, both of which Verdichtungskonten builds first.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string path_personKonto = string.Empty;
            string path_sachKonto = string.Empty;
            string path_buchung = string.Empty;
            string path_kostenstelle = string.Empty;

            // All CSV files below Path_Import are scanned. If several files match the same kind,
            // the last one enumerated wins.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo file_buchungen = new FileInfo(item);
                string fileName = file_buchungen.Name.ToLower();
                // The checks are exclusive and run in this order, so a name containing both
                // "perskont" and "buchbelg" counts only as a personal-account file.
                if (fileName.Contains("perskont"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        path_personKonto = file_buchungen.FullName;
                    }
                }
                else if (fileName.Contains("kontplan"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_sachKonto = file_buchungen.FullName;
                    }
                }
                else if (fileName.Contains("buchbelg"))
                {
                    // The posting file is always taken for the collective-account pass, even when
                    // postings are not selected, so the personal accounts still get their
                    // VERDICHTKONTO.
                    path_kostenstelle = file_buchungen.FullName;
                    if (faktoren.Chk_Buchungen)
                    {
                        path_buchung = file_buchungen.FullName;
                    }
                }
            }

            if (!string.IsNullOrEmpty(path_kostenstelle))
            {
                Verdichtungskonten(path_kostenstelle, faktoren, kontenrahmen_Alt);
            }
            if (!string.IsNullOrEmpty(path_sachKonto))
            {
                Sachkonten(path_sachKonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_personKonto))
            {
                Personenkonten(path_personKonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_buchung))
            {
                Buchungen(path_buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Maps a personal account number, as an Int64 string, to the first four digits of its
        /// collective account. The first posting seen for an account wins.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Fills Dict_Verdichtung and rebuilds kontenrahmen_Alt.dictSkipkonten from the posting
        /// rows. Through GetBuchungen it also fills the posting cache that Buchungen reuses.
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            List<string[]> listeBuchungen = GetBuchungen(path);
            // The skip table is cleared first, so it holds only the collective accounts of this
            // file.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            foreach (var item in listeBuchungen)
            {
                string konto = "0";
                string gegenkonto = "0";
                try
                {
                    // Only personal-account rows (type other than "S") are read. G/L rows keep
                    // gegenkonto "0" and are passed over by the zero check below.
                    if (item[1].Replace("\"", "") != "S")
                    {
                        konto = Convert.ToInt64(item[0].Replace("\"", "")).ToString();
                        // Column 18 holds the collective account; its first four digits are kept.
                        // "14000000" gives "1400", and a value under four digits throws and only
                        // this row is skipped.
                        gegenkonto = Convert.ToInt64(item[18].Replace("\"", "")).ToString();
                        gegenkonto = gegenkonto.Substring(0, 4);
                    }
                    // Example: a row of type "D" with account 10001 and column 18 "14000000" maps
                    // "10001" to "1400" and adds "1400" to the skip accounts. Buchungen then drops
                    // G/L postings on 1400.
                    if (Convert.ToInt64(gegenkonto) != 0)
                    {
                        if (!Dict_Verdichtung.ContainsKey(konto))
                        {
                            Dict_Verdichtung.Add(konto, gegenkonto);
                        }
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(gegenkonto))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(gegenkonto, 0);
                        }
                    }

                }
                catch (Exception)
                {
                }
            }
        }
        /// <summary>
        /// Reads the chart of accounts afresh, converts each account into the new chart and adds it
        /// to ListeStammSachkonten. A dotted target number is split into a main account and a
        /// sub-account.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> datein = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int znr = 0;
            foreach (var beleg in datein)
            {
                znr++;
                Sachkonto Stamm = new Sachkonto();
                Unterkonto stamm_Unterkonto = new Unterkonto();
                try
                {
                    Stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stamm.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Stamm.TypKonto = "S";


                    // Only the first four characters count, matching the "auf 4 gekürzt" length.
                    // Parsing then drops leading zeros, so "0480xxxx" gives "0480", which becomes
                    // "480".
                    Stamm.AltKonto = beleg[0].Replace("\"", "").Substring(0, 4);
                    if (Double.TryParse(Stamm.AltKonto, out double doubleValue))
                    {
                        Stamm.AltKonto = doubleValue.ToString();
                    }
                    Stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Stamm.AltKonto, faktoren.KrWechselAktiv);

                    // A target that is not a number means the account could not be mapped. Without
                    // a chart change it is marked rejected and listed for the user; with a chart
                    // change it is dropped without a notice.
                    if (Double.TryParse(Stamm.KONTO, out double doubleValueResult) == false)
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stamm.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Stamm);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv)
                        {
                            continue;
                        }
                    }

                    Stamm.KURZBEZ = beleg[2].Replace("\"", "").TrimEnd();
                    Stamm.BEZEICHNUNG = beleg[2].Replace("\"", "").TrimEnd();


                    // A target such as "1200.1" becomes main account "1200" with sub-account "1".
                    // The sub-account takes the description, and the main account's texts are
                    // cleared.
                    string[] test = Stamm.KONTO.Split(new char[] { '.' });
                    if (test.Length > 1)
                    {
                        Stamm.KONTO = test[0];
                        stamm_Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, test[1], Stamm.BEZEICHNUNG, test[0]);
                        Stamm.KURZBEZ = "";
                        Stamm.BEZEICHNUNG = "";
                    }
                    if (Double.TryParse(Stamm.KONTO, out double doubleValue_))
                    {
                        Stamm.Sachkonto_Nummern_Erweitern(Stamm, faktoren);
                    }
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Stamm);
                    // Only a sub-account whose SATZARTUKTO is "UK" is kept.
                    if (stamm_Unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stamm_Unterkonto);
                    }

                }
                catch (Exception a)
                {
                    // On an error the user sees the 1-based row number. OK skips the row; any
                    // other answer returns at once, so the de-duplication and sorting below are
                    // skipped.
                    if (Stamm.ErrorResult(a, znr) == DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            datein.Clear();
            // Duplicates are removed by Sachkonto's own equality. The whole list, including
            // entries added before this call, is then sorted numerically by KONTO, and the
            // sub-accounts by main account and then sub-account number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Reads the personal accounts, converts and range-checks their numbers, attaches the
        /// mapped collective account from Dict_Verdichtung and splits them into debtor and creditor
        /// lists.
        /// </summary>
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> datein = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int znr = 0;
            foreach (var person in datein)
            {
                znr++;
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column layout: 0 number, 1 type, 2 name (also used as short name), 3 second
                    // name, 4 VAT ID, 5 street, 6 PO box, 7 postcode, 8 country, 9 city.
                    personenkonto.TypKonto = person[1].Replace("\"", "");

                    personenkonto.AltKonto = person[0].Replace("\"", "");
                    if (Double.TryParse(personenkonto.AltKonto, out double doubleValue))
                    {
                        personenkonto.AltKonto = doubleValue.ToString();
                    }

                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    // An unmappable number is handled as in Sachkonten: it is listed as rejected
                    // without a chart change and skipped without a notice with one.
                    if (Double.TryParse(personenkonto.KONTO, out double doubleValueResult) == false)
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
                    // A multiplier widens the number, for example 10001 × 10 = 100010; a value of
                    // 1 or less leaves it unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The converted number must lie between the first debtor and the last creditor
                    // number of the new chart. Outside that range OK lists the account and skips
                    // it, and any other answer ends the import of personal accounts without
                    // sorting.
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

                    personenkonto.BEZEICHNUNG = person[2].Replace("\"", "").TrimEnd();
                    personenkonto.KURZBEZ = person[2].Replace("\"", "").TrimEnd();
                    personenkonto.BEZEICHNUNG2 = person[3].Replace("\"", "").TrimEnd();
                    personenkonto.USTID = person[4].Replace("\"", "").TrimEnd();
                    personenkonto.STRASSE = person[5].Replace("\"", "").TrimEnd();
                    personenkonto.POSTFACH = person[6].Replace("\"", "").TrimEnd();
                    personenkonto.PLZ = person[7].Replace("\"", "").TrimEnd();
                    personenkonto.LAND = person[8].Replace("\"", "").TrimEnd();
                    personenkonto.ORT = person[9].Replace("\"", "").TrimEnd();

                    // The lookup key is AltKonto as an Int64 string, the same form
                    // Verdichtungskonten stores. When no entry is found, an empty string is still
                    // passed through the G/L converter.
                    string verdichtkonto = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(personenkonto.AltKonto).ToString()))
                    {
                        verdichtkonto = Dict_Verdichtung[Convert.ToInt64(personenkonto.AltKonto).ToString()];
                    }
                    personenkonto.VERDICHTKONTO = verdichtkonto;
                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);



                    // Only an exact "D" counts as a debtor; every other type, including lower-case
                    // "d", is stored as creditor "K".
                    if (personenkonto.TypKonto == "D")
                    {
                        personenkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                }
                catch (Exception b)
                {
                    if (personenkonto.ErrorResult(b, znr) == DialogResult.OK)
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            datein.Clear();
            // Both lists are sorted numerically by the new account number, including entries that
            // were already present.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }



        /// <summary>
        /// Turns each cached posting row into a Buchung. It drops rows on skip accounts, rows that
        /// cannot be mapped and rows with a zero amount. Opening-balance entries become
        /// carry-forward postings; all other rows are booked against the clearing account.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int znr = 0;
            // These are the same rows Verdichtungskonten parsed, taken from the cache.
            List<string[]> datein = GetBuchungen(path);
            foreach (var beleg in datein)
            {
                znr++;
                Buchung buchung = new Buchung();
                Unterkonto stamm_Unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    buchung.TypKonto = beleg[1].Replace("\"", "");
                    buchung.AltKonto = beleg[0].Replace("\"", "");
                    // G/L accounts are cut to four characters, as in Sachkonten, so both readers
                    // produce the same account key.
                    if (buchung.TypKonto == "S")
                    {
                        buchung.AltKonto = buchung.AltKonto.Substring(0, 4);
                    }
                    if (Double.TryParse(buchung.AltKonto, out double doubleValue))
                    {
                        buchung.AltKonto = doubleValue.ToString();
                    }
                    // The skip check uses kontenrahmen_Alt's skip accounts, which
                    // Verdichtungskonten refilled, with the number in Int64 form when it is
                    // numeric.
                    bool _skipkonto = false;
                    if (Double.TryParse(buchung.AltKonto, out double doubleValueResult))
                    {
                        _skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        _skipkonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (_skipkonto)
                    {
                        continue;
                    }

                    // Ermitteln_Konto maps the account into the new chart and may set Abgelehnt; a
                    // rejected posting is listed and not imported.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stamm_Unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // Column 11 starts with yyyyMM, and the month gives the fiscal month. For
                    // example "202303…" gives 3, and faktoren.BuchungsMonat turns that into the
                    // booking date from which the calendar month and year are taken.
                    buchung.WjMonat = Convert.ToInt32(beleg[11].Replace("\"", "").Substring(4, 2));
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                    buchung.BELEGNR = beleg[8].Replace("\"", "");
                    // Column 9 holds the document date as yyyyMMdd: "20230315" becomes
                    // "15.03.2023", which is then checked against the booking date.
                    string jhr = beleg[9].Replace("\"", "").Substring(0, 4);
                    string mo = beleg[9].Replace("\"", "").Substring(4, 2);
                    string ta = beleg[9].Replace("\"", "").Substring(6, 2);
                    buchung.BELEGDATUM = ta + "." + mo + "." + jhr;
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BUCH_USTID = beleg[17].Replace("\"", "");

                    // Column 19 holds the cost center, replaced through Dict_Kost1 when an entry
                    // exists; the counter-side cost center is the same value.
                    buchung.KOST1 = beleg[19].Replace("\"", "");
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                    {
                        buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                    }
                    buchung.GKOST1 = buchung.KOST1;

                    // Semicolons are removed from the posting text, so it cannot break a
                    // semicolon-separated output line.
                    buchung.BUCHUNGSTEXT = beleg[12].Replace("\"", "").Replace(";", string.Empty);
                    buchung.BUCHUNGSKREIS = Convert.ToInt32(beleg[21].Replace("\"", ""));

                    buchung.BetragSoll = Convert.ToDouble(beleg[23].Replace("\"", ""));
                    buchung.BetragHaben = Convert.ToDouble(beleg[24].Replace("\"", ""));

                    // Columns 23 and 24 hold debit and credit, and column 25 the posting amount. A
                    // zero amount drops the row before it is added.
                    buchung.BETRAG = Convert.ToDouble(beleg[25].Replace("\"", ""));

                    if (buchung.BETRAG == 0.0) { continue; }

                    // An "eb-wert" in the text, in any case, marks an opening-balance entry. For
                    // G/L, debtor and creditor accounts the counter account becomes the matching
                    // carry-forward account with key "7". The amount moves to BetragSaldovortrag,
                    // and debit and credit are zeroed.
                    if (buchung.BUCHUNGSTEXT.ToLower().Contains("eb-wert"))
                    {
                        if (buchung.TypKonto == "S")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0.0;
                            buchung.BetragHaben = 0.0;
                        }
                        else if (buchung.TypKonto == "D")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0.0;
                            buchung.BetragHaben = 0.0;
                        }
                        else if (buchung.TypKonto == "K")
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                            buchung.BetragSoll = 0.0;
                            buchung.BetragHaben = 0.0;
                        }
                        else
                        {
                            // An opening-balance row with an unknown type is booked like a normal
                            // posting, against the clearing account with key "4".
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchung.BUCHUNGSSL = "4";
                        }
                    }
                    else
                    {
                        // Every other posting goes against the clearing account with key "4" and
                        // keeps its debit and credit amounts.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }


                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception a)
                {
                    // OK skips the failing row; any other answer stops reading and keeps the
                    // postings already added.
                    if (buchung.ErrorResult(a, znr) == DialogResult.OK)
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
    }
}
