/*
 * Reads a set of tab-separated text exports and turns them into master-data and posting objects
 * for the converter: the client master file, the chart of accounts, and per-year debtor, creditor
 * and ledger booking files. CanConvert decides from file names alone whether a folder holds such
 * an export. MandantenstammAusWirtschaftsjahr builds one client master record, taking the fiscal
 * year from the single booking file name and the address, tax and currency data from the second
 * row of mandant.txt. DatenEinlesen is then called with Faktoren whose import path and Wj_Beginn
 * are set; it picks that year's files and runs Konten before the three booking readers. Every
 * reader appends to the lists of the shared ThirdPartyProvidersImport object and puts rejected or
 * out-of-range entries on its static hint lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{

    /// <summary>
    /// Provider behind IThirdPartyProvider whose constant properties tell the import form which
    /// options to show, lock and preset, while its methods do the detection and reading.
    /// </summary>
    public class MonKey : IThirdPartyProvider
    {
        /// <summary>
        /// Encoding used for every read of the export files, both mandant.txt and the tab-separated
        /// files passed to PrepareData; it defaults to code page 1252 and can be replaced before
        /// reading.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Fixed preparation mode reported to the caller; in line with it, the booking readers post
        /// every line against faktoren.Neu_Skr_VerrechnungsKonto as counter-account, except
        /// opening-balance lines.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; } = false;

        public bool cbx_Aufbereitung_Enabled { get; set; } = false;

        public bool Buchungskreisverwaltung { get; set; } = false;

        /// <summary>
        /// Steuerung der Controlling Verwaltung in den Stammdaten
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        /// <summary>
        /// Steuerung der Steuerschlüsselverwaltung in den Stdammdaten
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Steuerung der Checkbox im Formular FormFremdanbieterImport
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Each Enabled/Checked pair sets whether the user may change a box and what it starts as:
        /// postings, debtors, financial accounting, creditors and ledger accounts start checked and
        /// can be changed, while asset accounting, open-item lists and balance lists start
        /// unchecked and are locked.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client box starts checked but is locked, so the client master data is always part of
        /// an import through this provider.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// Reported as true; the booking readers fill BU_FREIESFELD1 with the original
        /// counter-account and BU_FREIESFELD2 with column 9 of the line.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        /// <summary>
        /// Reported as true; whatever its value, each booking reader asks
        /// kontenrahmen_Alt.SkipKonto_Check and drops lines whose old account it flags.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }

        /// <summary>
        /// All prefix options are disabled and both prefix values are 0, so the form adds no prefix
        /// to debtor or creditor numbers; in this class, personal account numbers are scaled
        /// through Multiplikator_Personenkonten in Konten instead.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// This class does not override ToString, so the result is the full type name including the
        /// namespace; callers in this class cut it with Split('.').Last() to get the bare class
        /// name used as the provider label.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Prüft ob die richtigen Fremdanbieterdaten auch vorliegen
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns>Wenn alle Daten vorliegen wird True sonst False zurück gegeben</returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Matching is by substring of the lowercased file name: "Buchungen2020.txt" counts as
            // a booking file and "Kontenrahmen2020.txt" as a chart of accounts, whereas the master
            // file must contain the whole name including ".txt".
            string mandantext = "mandant.txt";
            string buchungen = "buchungen";
            string kontenrahmen = "kontenrahmen";
            string dateivollständig;

            bool mandanttxt = false;
            bool buchungenvorhanden = false;
            bool kontenrahmenvorhanden = false;

            // A flag stays true once it is set, so the order of the paths and any duplicates make
            // no difference; the result is true only if all three kinds occur, and an empty list
            // gives false.
            foreach (string item in FremdanbieterInfos)
            {
                FileInfo FremdanbieterInfosFile = new FileInfo(item);
                dateivollständig = FremdanbieterInfosFile.Name.ToLower();
                if (dateivollständig.Contains(mandantext))
                {
                    mandanttxt = true;
                }
                if (dateivollständig.Contains(buchungen))
                {
                    buchungenvorhanden = true;
                }
                if (dateivollständig.Contains(kontenrahmen))
                {
                    kontenrahmenvorhanden = true;
                }
            }
            return (mandanttxt & buchungenvorhanden & kontenrahmenvorhanden);
        }

        /// <summary>
        /// Names this class answers to; SetControls compares them with exact, case-sensitive string
        /// equality.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>
            {
                "MonKey"
            };
        }

        /// <summary>
        /// Returns true only when ProviderName equals one of the EmbeddedProvider names exactly; a
        /// name that differs only in case gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool SetControls = false;
            foreach (string item in this.EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    SetControls = true;
                    break;
                }
            }
            return SetControls;
        }

        /// <param name="ProviderName"></param>
        /// <param name="PathZeitraum"></param>
        /// <param name="ErkennungArt"></param>
        /// <param name="faktoren"></param>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Every path returns a list with exactly one Mandantenstamm; failure shows as Result
            // false and, on the early exits, an empty Mandantennummer.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> MListMandantenstaemme = new List<Mandantenstamm>();
            FileInfo FremdanbieterInfosFile;
            List<string> Midata = new List<string>();
            List<string> MandantDateien = new List<string>();
            Mandantenstamm Mandantenstammdaten = new Mandantenstamm();

            // Only the "manuell" detection mode runs FremdanbieterCheckManuell, which decides
            // Result on the record; any other mode treats the folder as already recognised and
            // marks it successful.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstammdaten);
            }
            else
            {
                Mandantenstammdaten.Result = true;
            }

            // After a failed manual check, ErrorResult decides only whether Mandantennummer is
            // blanked first; either way the record is returned without any master data read.
            if (!Mandantenstammdaten.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstammdaten.Mandantennummer = string.Empty;
                    MListMandantenstaemme.Add(Mandantenstammdaten);
                    return MListMandantenstaemme;
                }
            }
            else
            {
                List<string> FremdanbieterInfos = new List<string>();
                
                /// Wird benötigt um zu prüfen ob Z.B. 01.01.2020 bis 31.12.2020 und auch 01.01.2020 bis 30.06.2020 unktereinander stehen.
                FremdanbieterInfos = Directory.EnumerateFiles(PathZeitraum, "buchungen*.txt".ToLower(), SearchOption.AllDirectories).ToList();

                /// wenn "buchungen*.txt" mehr als 1 Wirtschaftsjahr inhaltiert ist deren Anzahl im Fehler angegeben
                /// und abgebrochen
                if (
                    FremdanbieterInfos.Count > 1)
                {
                    // The record is returned with Result false and an empty Mandantennummer, so no
                    // master data is read; having no booking file at all does not stop here.
                    var Test = Mandantenstammdaten.Error_AnzahlJahre_Result(FremdanbieterInfos.Count, NameDerKlasse.Split('.').Last());
                    FremdanbieterInfos.Clear();
                    Mandantenstammdaten.Mandantennummer = string.Empty;
                    Mandantenstammdaten.Result = false;
                    MListMandantenstaemme.Add(Mandantenstammdaten);
                    return MListMandantenstaemme;
                }

                // With one booking file, the year is its name without "Buchungen" and ".txt", so
                // "Buchungen2020.txt" and "buchungen2020.txt" give "2020". A non-numeric rest
                // clears Jahr. With no
                // booking file, indexing [0] throws, the empty catch swallows it and Jahr keeps
                // the record's default.
                try
                {
                    FremdanbieterInfosFile = new FileInfo(Directory.EnumerateFiles(PathZeitraum, "buchungen*.txt".ToLower(), SearchOption.AllDirectories).ToList()[0]);
                    Mandantenstammdaten.Jahr = FremdanbieterInfosFile.Name.ToLower().Replace("buchungen", string.Empty).Replace(".txt", string.Empty);
                    if (!long.TryParse(Mandantenstammdaten.Jahr, out long LongVersuch))
                    {
                        Mandantenstammdaten.Jahr = string.Empty;
                    }
                }
                catch (Exception)
                {
                }
                // einlesen der Mandantenstämme der verschiedenen Kanzleien und deren JahresVerzeichnisse.
                try
                {
                    // Every mandant.txt anywhere below the path is read in turn into the same
                    // record, so with several files the last one read wins for each field it sets.
                    MandantDateien = System.IO.Directory.EnumerateFiles(PathZeitraum, "mandant.txt".ToLower(), SearchOption.AllDirectories).ToList();
                    for (int i = 0; i < MandantDateien.Count; i++)
                    {
                        FremdanbieterInfosFile = new FileInfo(MandantDateien[i]);
                        Midata = File.ReadAllLines(FremdanbieterInfosFile.FullName, encoding).ToList();
                        for (int rowcount = 0; rowcount < Midata.Count; rowcount++)
                        {
                            // Only the second line (index 1) is used; the first line is treated as
                            // a header and any further lines are ignored.
                            if (rowcount == 1)
                            {
                                // Tab-split columns, each with quotes removed: 0 short name and
                                // Name1, 2 street, 3 postcode, 4 city, 5 phone, 6 fax, 7 e-mail, 9
                                // VAT ID, 10 chart, 11 taxation type, 12 currency, 13 tax number,
                                // 14 calendar-year flag. A row with fewer than 15 columns throws
                                // inside this try, shows the message and keeps the fields set up
                                // to that point.
                                var MidataNew = Midata[rowcount].Split('\t');
                                try
                                {
                                    Mandantenstammdaten.Kurzbezeichnung = MidataNew[0].Replace("\"", "");
                                    Mandantenstammdaten.Name1 = MidataNew[0].Replace("\"", "");
                                    Mandantenstammdaten.Strasse = MidataNew[2].Replace("\"", "");
                                    Mandantenstammdaten.Plz = MidataNew[3].Replace("\"", "");
                                    Mandantenstammdaten.Ort = MidataNew[4].Replace("\"", "");
                                    Mandantenstammdaten.Telefon1 = MidataNew[5].Replace("\"", "");
                                    Mandantenstammdaten.Fax = MidataNew[6].Replace("\"", "");
                                    Mandantenstammdaten.Email = MidataNew[7].Replace("\"", "");
                                    Mandantenstammdaten.UstID = MidataNew[9].Replace("\"", "");
                                    // The chart label is cut down to its number by removing a
                                    // fixed prefix and the "(BV)" marker and then leading spaces;
                                    // SkrArt records that the chart came with the data.
                                    Mandantenstammdaten.SKR = MidataNew[10].Replace("\"", "").Replace("TORDEREL SKR 0", string.Empty).Replace("(BV)", string.Empty).TrimStart();
                                    Mandantenstammdaten.SkrArt = "angeliefert";
                                    // Only the two known German texts are mapped: cash-basis
                                    // income surplus accounting becomes "ist", comparison of
                                    // business assets becomes "soll", and any other text,
                                    // including an empty one, becomes "unbekannt".
                                    Mandantenstammdaten.VersteuerungsArt = MidataNew[11].Replace("\"", "");
                                    if (Mandantenstammdaten.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                    {
                                        Mandantenstammdaten.VersteuerungsArt = "ist";
                                    }
                                    else if (Mandantenstammdaten.VersteuerungsArt == "Betriebsvermögensvergleich")
                                    {
                                        Mandantenstammdaten.VersteuerungsArt = "soll";
                                    }
                                    else
                                    {
                                        Mandantenstammdaten.VersteuerungsArt = "unbekannt";
                                    }
                                    // The euro sign becomes the code "EUR"; any other currency
                                    // text passes through unchanged.
                                    Mandantenstammdaten.Hauswaehrung = MidataNew[12].Replace("\"", "").Replace("€", "EUR");
                                    Mandantenstammdaten.SteuerNummer = MidataNew[13].Replace("\"", "");

                                    /// Prüfung ob der Mandant Kalenderjahr ist
                                    if (!string.IsNullOrEmpty(MidataNew[14].Replace("\"", "")) && !string.IsNullOrEmpty(Mandantenstammdaten.Jahr))
                                    {
                                        if (MidataNew[14].Replace("\"", "").ToLower() == "false")
                                        {
                                            Mandantenstammdaten.WjBeginnTag = "01";
                                            Mandantenstammdaten.WjBeginnMonat = "01";
                                            Mandantenstammdaten.WjBeginnJahr = Mandantenstammdaten.Jahr;
                                            Mandantenstammdaten.WjBeginn = Mandantenstammdaten.WjBeginnTag + "." + Mandantenstammdaten.WjBeginnMonat + "." + Mandantenstammdaten.WjBeginnJahr;
                                            Mandantenstammdaten.WjEndeTag = "31";
                                            Mandantenstammdaten.WjEndeMonat = "12";
                                            Mandantenstammdaten.WjEndeJahr = Mandantenstammdaten.Jahr;
                                            Mandantenstammdaten.WjEnde = Mandantenstammdaten.WjEndeTag + "." + Mandantenstammdaten.WjEndeMonat + "." + Mandantenstammdaten.WjEndeJahr;

                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                // Ende 
                                Mandantenstammdaten.PathOriginalFibu = FremdanbieterInfosFile.DirectoryName;
                                // Together with the line above, this stores the folder of the
                                // mandant.txt just read and the bare class name; Result becomes
                                // true even if the column parsing above threw.
                                Mandantenstammdaten.Provider = NameDerKlasse.Split('.').Last();
                                Mandantenstammdaten.Result = true;
                            }
                        }

                        // laden der importierten Stammdaten bei einem zweiten Durchlauf
                        List<string> imports = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        // The search covers the whole path and runs once for each mandant.txt, so
                        // the same dtb_mandant2.csv paths go to MandantenstammGespeichert after
                        // each master file.
                        if (imports.Count > 0)
                        {
                            Mandantenstammdaten.MandantenstammGespeichert(Mandantenstammdaten, imports);
                        }
                        // Ende
                    }
                }
                catch (Exception ex)
                {
                    // An error while listing or reading files ends the loop; the message is shown
                    // and the record is still returned with Result as it stood.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            MListMandantenstaemme.Add(Mandantenstammdaten);
            return MListMandantenstaemme;
        }

        /// <summary>
        /// Scans faktoren.Path_Import for .txt files whose lowercased name contains a kind stem
        /// plus the year of Wj_Beginn; for Wj_Beginn "01.01.2020" it selects names containing
        /// "kontenrahmen2020", "debitoren2020", "kreditoren2020" or "sachkonten2020", and other
        /// years are ignored. The chart file is taken only if debtors, creditors or ledger accounts
        /// are checked, and the booking files only if postings are checked. If several files match
        /// one kind, the last one enumerated wins.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo FremdanbieterInfosFile;
            string ImportPath_Konten = string.Empty;
            string ImportPath_BuDeb = string.Empty;
            string ImportPath_BuKred = string.Empty;
            string ImportPath_BuSach = string.Empty;

            // With at least one .txt file present, Wj_Beginn must parse with DateTime.Parse;
            // otherwise the exception leaves this method before any reader runs.
            var files = System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories);
            foreach (string item in files)
            {
                FremdanbieterInfosFile = new FileInfo(item);
                string dateivollständig = FremdanbieterInfosFile.Name.ToLower();

                // Because of the else-if chain, each file is tested against the stems in this
                // order and feeds at most one reader.
                if (dateivollständig.Contains(("kontenrahmen" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        ImportPath_Konten = FremdanbieterInfosFile.FullName;
                    }
                }
                else if (dateivollständig.Contains(("debitoren" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        ImportPath_BuDeb = FremdanbieterInfosFile.FullName;
                    }
                }
                else if (dateivollständig.Contains(("kreditoren" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        ImportPath_BuKred = FremdanbieterInfosFile.FullName;
                    }
                }
                else if (dateivollständig.Contains(("sachkonten" + DateTime.Parse(faktoren.Wj_Beginn).Year).ToLower()))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        ImportPath_BuSach = FremdanbieterInfosFile.FullName;
                    }
                }
            }
            // Each reader runs only when a path was chosen for it, so a missing file skips that
            // part without a message; the chart is always read before the postings.
            if (!string.IsNullOrEmpty(ImportPath_Konten))
            {
                Konten(ImportPath_Konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(ImportPath_BuDeb))
            {
                BuchungenDebitoren(ImportPath_BuDeb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(ImportPath_BuKred))
            {
                BuchungenKreditoren(ImportPath_BuKred, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(ImportPath_BuSach))
            {
                BuchungenSachkonten(ImportPath_BuSach, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads the chart export, skipping the header row, and sorts each row by the type in
        /// column 2: "Debitoren/" and "Kreditoren/" must match exactly, including case and the
        /// trailing slash, and every other value is read as a ledger account. Debtors and creditors
        /// go to their master lists after a range check, and ledger accounts go to
        /// ListeStammSachkonten, with sub-accounts split off.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each line at tabs with the configured encoding; every row is a
            // string array indexed by column.
            List<string[]> Midata = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var rowcount = 0;
            foreach (var item in Midata.Skip(1))
            {
                rowcount++;
                // New objects are made for every row, so a row that is skipped or fails leaves
                // nothing behind in the next one; only the object matching the row's type is
                // stored.
                Sachkonto stammsachkonto = new Sachkonto();
                Unterkonto stammunterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    // Both kinds of master record carry the fiscal-year start as booking date and
                    // the new client number.
                    stammsachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    stammsachkonto.TypKonto = item[2].Replace("\"", "");

                    if (stammsachkonto.TypKonto.Equals("Debitoren/"))
                    {
                        // A numeric old number is normalised by a round trip through double, so
                        // "0012345" becomes "12345"; a non-numeric number is kept as it is.
                        personenkonto.AltKonto = item[0].Replace("\"", "");
                        if (double.TryParse(personenkonto.AltKonto, out _))
                        {
                            personenkonto.AltKonto = double.Parse(personenkonto.AltKonto).ToString();
                        }
                        // The old number is mapped to the new chart; a result that does not parse
                        // as a number means no mapping was found and is handled in the else branch
                        // below.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(personenkonto.KONTO, out _))
                        {
                            /// Multiplizieren
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Scaling by the multiplier, e.g. 12345 with multiplier 10 gives
                                // 123450; the number must fit in Int64, otherwise the row fails
                                // into the catch below.
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The final number must lie within the debtor range, both ends
                            // included; with a range of 10000 to 69999, 123450 falls outside. If
                            // Error_Multiplizieren returns OK, the account is put on the hint list
                            // and the row is skipped; any other answer ends Konten at once,
                            // leaving the lists partly filled and unsorted.
                            if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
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
                        }
                        else
                        {
                            // Without a chart change, an account with no mapping is marked
                            // Abgelehnt and listed for review; with a chart change it is left out
                            // without any hint.
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        // Column 1 serves as both short name and description and column 11 as VAT
                        // ID; only rows that reach this point enter ListeStammDebitoren.
                        personenkonto.KURZBEZ = item[1].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                        personenkonto.USTID = item[11].Replace("\"", "");
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else if (stammsachkonto.TypKonto.Equals("Kreditoren/"))
                    {
                        // Same steps as the debtor branch, but checked against the creditor range
                        // and stored in ListeStammKreditoren.
                        personenkonto.AltKonto = item[0].Replace("\"", "");
                        if (double.TryParse(personenkonto.AltKonto, out _))
                        {
                            personenkonto.AltKonto = double.Parse(personenkonto.AltKonto).ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(personenkonto.KONTO, out _))
                        {
                            /// Multiplizieren
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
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
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        personenkonto.KURZBEZ = item[1].Replace("\"", "");
                        personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                        personenkonto.USTID = item[11].Replace("\"", "");
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                    else
                    {
                        stammsachkonto.AltKonto = item[0].Replace("\"", "");
                        if (double.TryParse(stammsachkonto.AltKonto, out _))
                        {
                            stammsachkonto.AltKonto = double.Parse(stammsachkonto.AltKonto).ToString();
                        }
                        // Ledger accounts are mapped with Konverter_Konto_Sachkonten; a dot in the
                        // result marks a sub-account of the part before it.
                        stammsachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsachkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(stammsachkonto.KONTO, out _))
                        {
                            stammsachkonto.KURZBEZ = item[1].Replace("\"", "");
                            stammsachkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                            // A mapped number such as "1200.01" is split: "1200" stays the
                            // account, while "01" and the description go, with client number and
                            // fiscal-year start, to UnterkontoSachkontoErmitteln. The ledger
                            // account's own names are then blanked. Mandant_Nummer_Neu must parse
                            // as Int64 here.
                            string[] f = stammsachkonto.KONTO.Split('.');
                            if (f.Length > 1)
                            {
                                stammsachkonto.KONTO = f[0];
                                stammunterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, f[1], stammsachkonto.BEZEICHNUNG, f[0]);
                                stammsachkonto.KURZBEZ = "";
                                stammsachkonto.BEZEICHNUNG = "";
                            }
                        }
                        else
                        {
                            // The same rule as for personal accounts: reject and list without a
                            // chart change, drop silently with one.
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammsachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammsachkonto);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }
                        // Sachkonto_Nummern_Erweitern adjusts the numeric account number using the
                        // settings in faktoren before the record is stored.
                        if (double.TryParse(stammsachkonto.KONTO, out _))
                        {
                            stammsachkonto.Sachkonto_Nummern_Erweitern(stammsachkonto, faktoren);
                        }
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonto);
                        // A sub-account is stored only if UnterkontoSachkontoErmitteln marked it
                        // with SATZARTUKTO "UK"; for rows without a dotted number this code does
                        // not touch stammunterkonto.
                        if (stammunterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammunterkonto);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception in a row goes to ErrorResult with the row counter; OK skips
                    // the row, and any other answer ends Konten before the sorting below.
                    if (stammsachkonto.ErrorResult(ex, rowcount).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Midata.Clear();

			// Ledger accounts are sorted numerically by KONTO; a non-numeric KONTO throws here
			// with no catch, so the exception leaves Konten.
			IOrderedEnumerable<Sachkonto> qstammsachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));

			thirdPartyProvidersImport.ListeStammSachkonten = qstammsachkonten.ToList();

			// Distinct keeps the first of each set of equal entries and keeps the sorted order.
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            try
            {
                // OrderBy runs lazily inside ToList, so a non-numeric sub-account number throws
                // before the assignment; the message is shown and the list keeps its insertion
                // order.
                IOrderedEnumerable<Unterkonto> qstammunterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));

                thirdPartyProvidersImport.ListeStammUnterkonten = qstammunterkonten.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Reads the debtor booking export, skipping the header row. It uses column 0 for the
        /// account, 1 for a date as day-month-year with dashes, 2 for the voucher number, 3 for the
        /// text, 4 for the counter-account, 5 and 6 for debit and credit, and 9 for free field 2.
        /// Each line that is kept becomes one Buchung in ListeBuchung.
        /// </summary>
        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Midata = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var rowcount = 0;
            foreach (var item in Midata.Skip(1))
            {
                rowcount++;
                Buchung Buchungsdaten = new Buchung();
                // Passed to the account lookup below; this method makes no further use of it.
                Unterkonto stammunterkonto = new Unterkonto();

                try
                {
                    Buchungsdaten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The old account is normalised the same way as in Konten, so "0012345"
                    // becomes "12345".
                    Buchungsdaten.AltKonto = item[0].Replace("\"", "");
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        Buchungsdaten.AltKonto = double.Parse(Buchungsdaten.AltKonto).ToString();
                    }
                    bool SkipKonto = false;
                    // A numeric account is checked in integer form and anything else as raw text;
                    // a flagged account drops the line without any hint entry.
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungsdaten.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchungsdaten.AltKonto);
                    }
                    if (SkipKonto)
                    {
                        continue;
                    }
                    // The new account is found on the record itself; if the lookup marks it
                    // Abgelehnt, the line goes to the booking hint list and is not posted.
                    Buchungsdaten.KONTO = Buchungsdaten.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stammunterkonto).ToString();
                    if (Buchungsdaten.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungsdaten);
                        continue;
                    }
                    Buchungsdaten.AltGegenkonto = item[4].Replace("\"", "");
                    Buchungsdaten.BU_FREIESFELD1 = item[4].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    // An opening balance is a line with an empty counter-account and the text
                    // exactly "EB-Wert:"; it is posted against the debtor carry-forward account
                    // with key "7". Every other line goes against the clearing account with key
                    // "4". The original counter-account stays in AltGegenkonto and free field 1.
                    if (Buchungsdaten.AltGegenkonto == string.Empty && Buchungsdaten.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        Buchungsdaten.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungsdaten.BUCHUNGSSL = "4";
                    }
                    // An empty date falls back to the fiscal-year start; otherwise "31-12-2020" is
                    // rebuilt as "2020.12.31", which Convert.ToDateTime must accept. A date with
                    // fewer than three parts throws and goes to ErrorResult.
                    if (string.IsNullOrEmpty(item[1].Replace("\"", "")))
                    {
                        Buchungsdaten.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        string[] Datum = item[1].Replace("\"", "").Split('-');
                        var YYYY = Datum[2];
                        var MM = Datum[1];
                        var DD = Datum[0];
                        Buchungsdaten.BELEGDATUM = YYYY + "." + MM + "." + DD;
                    }
                    // The voucher date is checked against the settings in faktoren and then used
                    // as the posting date, from which the fiscal-year month and the calendar month
                    // and year are derived.
                    Buchungsdaten.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungsdaten.BELEGDATUM), faktoren);
                    Buchungsdaten.BUCHUNGSDATUMTAG = Buchungsdaten.BELEGDATUM;
                    Buchungsdaten.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsdaten.BUCHUNGSDATUMTAG);
                    Buchungsdaten.KaldenderJahrMonat = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungsdaten.KaldenderJahrJahr = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungsdaten.BELEGNR = item[2].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    // Debit and credit are parsed with the current culture, and the amount is
                    // debit minus credit rounded to two places, e.g. 100 and 40.5 give 59.5; equal
                    // values give 0 and the line is dropped.
                    Buchungsdaten.BetragSoll = Convert.ToDouble(item[5].Replace("\"", ""));
                    Buchungsdaten.BetragHaben = Convert.ToDouble(item[6].Replace("\"", ""));
                    Buchungsdaten.BETRAG = Math.Round(Buchungsdaten.BetragSoll - Buchungsdaten.BetragHaben, 2);

                    if (Buchungsdaten.BETRAG == 0)
                    {
                        continue;
                    }
                    // For opening balances the signed amount moves to BetragSaldovortrag, debit
                    // and credit are cleared and the voucher number becomes "Saldovortrag".
                    if (Buchungsdaten.BUCHUNGSSL == "7")
                    {
                        Buchungsdaten.BetragSaldovortrag = Buchungsdaten.BETRAG;
                        Buchungsdaten.BetragSoll = 0.00;
                        Buchungsdaten.BetragHaben = 0.00;
                        Buchungsdaten.BELEGNR = "Saldovortrag";
                    }
                    // Column 9 goes to free field 2 with dashes removed, so "12-34" becomes
                    // "1234".
                    Buchungsdaten.BU_FREIESFELD2 = item[9].Replace("\"", string.Empty).Replace("-", string.Empty);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungsdaten);
                }
                catch (Exception ex)
                {
                    // On OK the failing line is skipped; any other answer ends the reader, leaving
                    // the lines already added in ListeBuchung.
                    if (Buchungsdaten.ErrorResult(ex, rowcount).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Midata.Clear();
        }

        /// <summary>
        /// Reads the creditor booking export with the same columns and steps as BuchungenDebitoren;
        /// opening balances are posted against Neu_Skr_Sv_Kred.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Midata = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var rowcount = 0;
            foreach (var item in Midata.Skip(1))
            {
                rowcount++;
                Buchung Buchungsdaten = new Buchung();
                Unterkonto stammunterkonto = new Unterkonto();

                try
                {
                    Buchungsdaten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchungsdaten.AltKonto = item[0].Replace("\"", "");
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        Buchungsdaten.AltKonto = double.Parse(Buchungsdaten.AltKonto).ToString();
                    }
                    bool SkipKonto = false;
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungsdaten.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchungsdaten.AltKonto);
                    }
                    if (SkipKonto)
                    {
                        continue;
                    }
                    // The personal-account lookup decides the new account; a rejected line is
                    // listed for review instead of posted.
                    Buchungsdaten.KONTO = Buchungsdaten.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, stammunterkonto).ToString();
                    if (Buchungsdaten.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungsdaten);
                        continue;
                    }
                    Buchungsdaten.AltGegenkonto = item[4].Replace("\"", "");
                    Buchungsdaten.BU_FREIESFELD1 = item[4].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    // An empty counter-account together with the text "EB-Wert:" marks the
                    // creditor opening balance (key "7"); every other line uses the clearing
                    // account with key "4".
                    if (Buchungsdaten.AltGegenkonto == string.Empty && Buchungsdaten.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        Buchungsdaten.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungsdaten.BUCHUNGSSL = "4";
                    }
                    if (string.IsNullOrEmpty(item[1].Replace("\"", "")))
                    {
                        Buchungsdaten.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        // The day-month-year date is rebuilt in year.month.day order for
                        // Convert.ToDateTime; an empty date uses the fiscal-year start.
                        string[] Datum = item[1].Replace("\"", "").Split('-');
                        var YYYY = Datum[2];
                        var MM = Datum[1];
                        var DD = Datum[0];
                        Buchungsdaten.BELEGDATUM = YYYY + "." + MM + "." + DD;
                    }
                    Buchungsdaten.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungsdaten.BELEGDATUM), faktoren);
                    Buchungsdaten.BUCHUNGSDATUMTAG = Buchungsdaten.BELEGDATUM;
                    Buchungsdaten.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsdaten.BUCHUNGSDATUMTAG);
                    Buchungsdaten.KaldenderJahrMonat = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungsdaten.KaldenderJahrJahr = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungsdaten.BELEGNR = item[2].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    Buchungsdaten.BetragSoll = Convert.ToDouble(item[5].Replace("\"", ""));
                    Buchungsdaten.BetragHaben = Convert.ToDouble(item[6].Replace("\"", ""));
                    // A zero amount after rounding to two places drops the line.
                    Buchungsdaten.BETRAG = Math.Round(Buchungsdaten.BetragSoll - Buchungsdaten.BetragHaben, 2);

                    if (Buchungsdaten.BETRAG == 0)
                    {
                        continue;
                    }
                    if (Buchungsdaten.BUCHUNGSSL == "7")
                    {
                        Buchungsdaten.BetragSaldovortrag = Buchungsdaten.BETRAG;
                        Buchungsdaten.BetragSoll = 0.00;
                        Buchungsdaten.BetragHaben = 0.00;
                        Buchungsdaten.BELEGNR = "Saldovortrag";
                    }
                    Buchungsdaten.BU_FREIESFELD2 = item[9].Replace("\"", string.Empty).Replace("-", string.Empty);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungsdaten);
                }
                catch (Exception ex)
                {
                    // On OK the failing line is skipped, otherwise the reader stops and keeps what
                    // it has added so far.
                    if (Buchungsdaten.ErrorResult(ex, rowcount).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Midata.Clear();
        }

        /// <summary>
        /// Reads the ledger booking export with the same columns and steps as the debtor reader,
        /// but maps accounts with Ermitteln_Konto_Eindeutig_Sachkonten and posts opening balances
        /// against Neu_Skr_Sv_Sach.
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Midata = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

            var rowcount = 0;
            foreach (var item in Midata.Skip(1))
            {
                rowcount++;
                Buchung Buchungsdaten = new Buchung();
                Unterkonto stammunterkonto = new Unterkonto();

                try
                {
                    Buchungsdaten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchungsdaten.AltKonto = item[0].Replace("\"", "");
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        Buchungsdaten.AltKonto = double.Parse(Buchungsdaten.AltKonto).ToString();
                    }
                    bool SkipKonto = false;
                    if (double.TryParse(Buchungsdaten.AltKonto, out _))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungsdaten.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchungsdaten.AltKonto);
                    }
                    if (SkipKonto)
                    {
                        continue;
                    }
                    // The ledger-account lookup decides the new account; a rejected line goes to
                    // the booking hint list.
                    Buchungsdaten.KONTO = Buchungsdaten.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, stammunterkonto).ToString();
                    if (Buchungsdaten.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungsdaten);
                        continue;
                    }
                    Buchungsdaten.AltGegenkonto = item[4].Replace("\"", "");
                    Buchungsdaten.BU_FREIESFELD1 = item[4].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    // An empty counter-account together with the text "EB-Wert:" marks the ledger
                    // opening balance (key "7"); other lines use the clearing account with key
                    // "4".
                    if (Buchungsdaten.AltGegenkonto == string.Empty && Buchungsdaten.BUCHUNGSTEXT.Equals("EB-Wert:"))
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        Buchungsdaten.BUCHUNGSSL = "7";
                    }
                    else
                    {
                        Buchungsdaten.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchungsdaten.BUCHUNGSSL = "4";
                    }
                    if (string.IsNullOrEmpty(item[1].Replace("\"", "")))
                    {
                        Buchungsdaten.BELEGDATUM = faktoren.Wj_Beginn;
                    }
                    else
                    {
                        // An empty date uses the fiscal-year start; otherwise the day, month and
                        // year parts are put back together as year.month.day, and fewer than three
                        // parts throws.
                        string[] Datum = item[1].Replace("\"", "").Split('-');
                        var YYYY = Datum[2];
                        var MM = Datum[1];
                        var DD = Datum[0];
                        Buchungsdaten.BELEGDATUM = YYYY + "." + MM + "." + DD;
                    }
                    Buchungsdaten.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungsdaten.BELEGDATUM), faktoren);
                    Buchungsdaten.BUCHUNGSDATUMTAG = Buchungsdaten.BELEGDATUM;
                    Buchungsdaten.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungsdaten.BUCHUNGSDATUMTAG);
                    Buchungsdaten.KaldenderJahrMonat = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchungsdaten.KaldenderJahrJahr = DateTime.Parse(Buchungsdaten.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchungsdaten.BELEGNR = item[2].Replace("\"", "");
                    Buchungsdaten.BUCHUNGSTEXT = item[3].Replace("\"", "").Replace(";", "");
                    Buchungsdaten.BetragSoll = Convert.ToDouble(item[5].Replace("\"", ""));
                    Buchungsdaten.BetragHaben = Convert.ToDouble(item[6].Replace("\"", ""));
                    // The signed amount is debit minus credit rounded to two places; a zero result
                    // drops the line, e.g. 25 and 25 give 0.
                    Buchungsdaten.BETRAG = Math.Round(Buchungsdaten.BetragSoll - Buchungsdaten.BetragHaben, 2);

                    if (Buchungsdaten.BETRAG == 0)
                    {
                        continue;
                    }
                    if (Buchungsdaten.BUCHUNGSSL == "7")
                    {
                        Buchungsdaten.BetragSaldovortrag = Buchungsdaten.BETRAG;
                        Buchungsdaten.BetragSoll = 0.00;
                        Buchungsdaten.BetragHaben = 0.00;
                        Buchungsdaten.BELEGNR = "Saldovortrag";
                    }
                    Buchungsdaten.BU_FREIESFELD2 = item[9].Replace("\"", string.Empty).Replace("-", string.Empty);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungsdaten);
                }
                catch (Exception ex)
                {
                    // On OK the failing line is skipped, otherwise the reader stops and keeps the
                    // lines already added.
                    if (Buchungsdaten.ErrorResult(ex, rowcount).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Midata.Clear();
        }
    }
}
