/*
 * Reads a semicolon-separated export made of a journal, account sheets ("kontoblatt") and a
 * balance list ("saldenliste"), always decoded as code page 1252. CanConvert recognises such a
 * folder by its file names. MandantenstammAusWirtschaftsjahr scans the single balance list for
 * seven labelled rows whose account numbers feed the client master data. DatenEinlesen runs
 * Sachkontenstamm, which fills the account master and balance lists, and then either Buchungen,
 * which imports the account-sheet postings, or Buchungen_Saldenliste, which builds postings from
 * the balances. Results go into the ThirdPartyProvidersImport passed in, and rejected accounts go
 * into its static hint lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Globalization;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The property values below are fixed answers to the form. Assets, open items, prefixes and
    /// client editing are disabled. General ledger, customers, suppliers, postings and balance
    /// lists are enabled and checked.
    /// </summary>
    class Mesonic : IThirdPartyProvider
    {
        /// <summary>
        /// Together with encoding, Automatically and Buchungskreisverwaltung,
        /// cbx_Aufbereitung_Enabled is one of the few members callers can set; every other flag is
        /// a constant.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto"; public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Code page 1252 is used for every file this class reads. The label prefix
        /// "saldenvorträge, sachkonten" contains an umlaut, and it matches only when the file is
        /// decoded with this code page.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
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

        public bool chk_SaldenListen_Enabled => true;
        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => true;
        public bool skipKonten_Standard => true;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// Object.ToString gives the full type name. Callers use the segment after the last dot as
        /// the provider name.
        /// </summary>
        public string NameDerKlasse => this.ToString();
        /// <summary>
        /// Matches case-insensitively on file names only, never on content. A folder qualifies when
        /// some name contains "journal", some name contains "kontoblatt", some name contains
        /// "saldenliste" and no name contains "index.xml". For example, Journal.txt, Kontoblatt.txt
        /// and Saldenliste.txt give true, and adding index.xml gives false. A single name that
        /// contains all three words sets all three flags on its own.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Buchungen = "journal";
            string Sachkonten = "kontoblatt";
            string Salden = "saldenliste";
            string Index = "index.xml";

            bool buchungen = false;
            bool sachkonten = false;
            bool salden = false;
            bool index = false;


            foreach (var file in FremdanbieterInfos)
            {
                FileInfo info = new FileInfo(file);
                if (info.Name.ToLower().Contains(Buchungen)) { buchungen = true; }
                if (info.Name.ToLower().Contains(Sachkonten)) { sachkonten = true; }
                if (info.Name.ToLower().Contains(Salden)) { salden = true; }
                if (info.Name.ToLower().Contains(Index)) { index = true; }
            }
            return buchungen && sachkonten && salden && !index;
        }
        /// <summary>
        /// Returns the provider names this class answers for; SetControls compares against this
        /// list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> embeddedProviders = new List<string>()
            {"Mesonic"};
            return embeddedProviders;
        }
        /// <summary>
        /// Compares ProviderName with each embedded name by case-sensitive ordinal equality. A name
        /// that differs only in case returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool SetControls = false;
            var EmbeddedProvider = this.EmbeddedProvider();
            foreach (var x in EmbeddedProvider)
            {
                if (x == ProviderName)
                {
                    SetControls = true;
                    break;
                }
            }
            return SetControls;
        }
        /// <summary>
        /// Always returns a list with exactly one entry. In manual mode the external check sets
        /// Result; otherwise Result is preset to true. If the check fails and ErrorResult gives
        /// "OK", the method returns early with an empty client number. Any other answer continues
        /// with the common tail below, which sets the provider name, the account lengths and the
        /// saved master data.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstammLIST = new List<Mandantenstamm>();

            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Only the exact lowercase string "manuell" triggers the check. Any other value,
            // including null, counts as automatic detection.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;

                    mandantenstammLIST.Add(mandantenstamm);
                    return mandantenstammLIST;
                }
            }
            else
            {
                List<string> listFiles_2 = new List<string>();
                listFiles_2 = Directory.EnumerateFiles(PathZeitraum, "saldenliste*.txt".ToLower(),
                              System.IO.SearchOption.AllDirectories)
                              .ToList();

                // Each balance list stands for one fiscal year, so more than one match means the
                // folder spans several years. Error_AnzahlJahre_Result gets the count and the
                // short class name. The returned entry has Result false and an empty client
                // number.
                if (listFiles_2.Count > 1) // jede Datei ist ein eigenes Wj
                {
                    string Error_AnzahlJahre_Result = mandantenstamm.Error_AnzahlJahre_Result(listFiles_2.Count, NameDerKlasse.Split('.').Last()).ToString();
                    listFiles_2.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammLIST.Add(mandantenstamm);
                    return mandantenstammLIST;
                }
                // Any exception in this block, such as a line without a semicolon (ElementAt(1)
                // fails) or a non-numeric amount cell, is shown. SkrParameter and PathOriginalFibu
                // are then not reached, and the method continues with the common tail.
                try
                {
                    List<string> listFiles = new List<string>();
                    List<string> lines = new List<string>();

                    // The same search runs again; here at most one file can match, and only
                    // listFiles[0] is read.
                    listFiles = Directory.EnumerateFiles(PathZeitraum, "saldenliste*.txt".ToLower(),
                          System.IO.SearchOption.AllDirectories)
                          .ToList();

                    if (listFiles.Count > 0)
                    {
                        // Column 1 holds the label text and column 0 the value that each of the
                        // seven scans below extracts.
                        int einslesPosition = 1;
                        int einslesPosition_Betrag = 0;
                        string BanksummeWert = string.Empty;
                        string ForderungssummeWert = string.Empty;
                        string SummeGeldtransitkontoWert = string.Empty;
                        string KasseWert = string.Empty;
                        string EDVSummeWert = string.Empty;
                        string SaldenvortragWert = string.Empty;
                        string VerbindlichkeitssummeWert = string.Empty;

                        lines = System.IO.File.ReadAllLines(listFiles[0], encoding).ToList();

                        // Each loop takes the first row whose label starts with its prefix, after
                        // quotes are removed and the text is lowercased. The Int64 round trip
                        // strips leading zeros, so a cell "01800" becomes "1800". If no row
                        // matches, the value stays empty.
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                BanksummeWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                BanksummeWert = Convert.ToString(Convert.ToInt64(BanksummeWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                ForderungssummeWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                ForderungssummeWert = Convert.ToString(Convert.ToInt64(ForderungssummeWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                SummeGeldtransitkontoWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                SummeGeldtransitkontoWert = Convert.ToString(Convert.ToInt64(SummeGeldtransitkontoWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                KasseWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                KasseWert = Convert.ToString(Convert.ToInt64(KasseWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDVSummeWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                EDVSummeWert = Convert.ToString(Convert.ToInt64(EDVSummeWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                SaldenvortragWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                SaldenvortragWert = Convert.ToString(Convert.ToInt64(SaldenvortragWert));
                                break;
                            }
                        }
                        for (int i = 0; i < lines.Count; i++)
                        {
                            if (lines[i].Split(';').ElementAt(einslesPosition).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                VerbindlichkeitssummeWert = lines[i].Split(';').ElementAt(einslesPosition_Betrag).Replace("\"", string.Empty);
                                VerbindlichkeitssummeWert = Convert.ToString(Convert.ToInt64(VerbindlichkeitssummeWert));
                                break;
                            }
                        }
                        // Passes the seven extracted numbers, some possibly empty, to
                        // SkrParameter, which works on the same mandantenstamm instance.
                        mandantenstamm.SkrParameter(mandantenstamm, BanksummeWert, ForderungssummeWert, SummeGeldtransitkontoWert, KasseWert, EDVSummeWert, SaldenvortragWert, VerbindlichkeitssummeWert);

                        // Records the folder that holds the balance list. Because the search is
                        // recursive, this can be a subfolder of PathZeitraum.
                        FileInfo file = new FileInfo(listFiles[0]);
                        mandantenstamm.PathOriginalFibu = file.DirectoryName;
                    }
                    listFiles.Clear();
                    lines.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            // Runs on every path that reaches this point, including a failed check whose
            // ErrorResult is not "OK".
            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
            // Personal accounts are one digit longer than general ledger accounts: a length of "4"
            // gives "5". A non-numeric length makes Convert.ToInt32 throw, and this part lies
            // outside any try block.
            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
            {
                mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
            }
            // When files named dtb_mandant2.csv exist anywhere below PathZeitraum,
            // MandantenstammGespeichert receives all matches together with the entry built so far.
            List<string> listFiles_3 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv",
                         System.IO.SearchOption.AllDirectories).ToList();

            if (listFiles_3.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listFiles_3);
            }

            mandantenstammLIST.Add(mandantenstamm);
            return mandantenstammLIST;
        }
        /// <summary>
        /// Locates the input files first, then runs the master data import before the posting
        /// import; both use the same faktoren and old chart of accounts.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            string Path_Sachkonto = string.Empty;
            string Path_Buchung = string.Empty;

            // Visits every .txt file below Path_Import; when several names match, the last one
            // enumerated wins. A name containing both words counts as the balance list, because
            // that test comes first.
            foreach (string file_ in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                file = new FileInfo(file_);
                string file_name = file.Name.ToLower();
                if (file_name.Contains("saldenliste"))
                {
                    // The balance-list path is kept only when general ledger accounts are
                    // selected. Otherwise Path_Sachkonto stays empty and Sachkontenstamm is
                    // skipped.
                    if (faktoren.Chk_Sachkonten) { Path_Sachkonto = file.FullName; }
                }
                else if (file_name.Contains("kontoblatt"))
                {
                    if (faktoren.Chk_Buchungen) { Path_Buchung = file.FullName; }
                }
            }
            if (!string.IsNullOrEmpty(Path_Sachkonto)) { Sachkontenstamm(Path_Sachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

            // Aufbereitung_Buchungssatz chooses the posting source: 0 imports the account-sheet
            // postings and 1 derives postings from the balance list. Any other value imports no
            // postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0) { if (!string.IsNullOrEmpty(Path_Buchung)) { Buchungen(Path_Buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); } }
            else if (faktoren.Aufbereitung_Buchungssatz == 1) { if (!string.IsNullOrEmpty(Path_Sachkonto)) { Buchungen_Saldenliste(Path_Sachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); } }
        }
        /// <summary>
        /// Reads the balance list row by row after the header. Each row becomes a general ledger,
        /// customer (D) or supplier (K) record plus one Saldo, chosen by the old number times
        /// Multiplikator_Sachkonten. Columns used: 0 account, 1 name, 3/4 opening debit/credit, 5/6
        /// the values passed to SaldoLetzterMonat, 7/8 year debit/credit. A refused range dialog or
        /// a non-OK ErrorResult ends the method early and skips the final sorting.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> TORDEREL_Sachlist_ = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // Row counter, 1 for the first data row, handed to ErrorResult together with the
            // exception.
            int i = 0;
            foreach (string[] item in TORDEREL_Sachlist_.Skip(1))
            {
                i++;
                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();
                Personenkonto Personenkonto = new Personenkonto();

                Saldo Saldo = new Saldo();
                try
                {
                    // Master records are dated at fiscal-year start, while the balances below are
                    // dated at its end.
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The parse and ToString round trip removes leading zeros, so "0480" becomes
                    // "480". Non-numeric numbers are kept as they are.
                    Sachkonto.AltKonto = item[0].Replace("\"", "");
                    if (double.TryParse(Sachkonto.AltKonto, out double XXX))
                    {
                        Sachkonto.AltKonto = XXX.ToString();
                    }
                    // A non-numeric result from the chart conversion marks an account that cannot
                    // be converted. Without a chart change it is flagged Abgelehnt and added to
                    // the static Liste_Hinweis_Konten_Kontenplan, which is shared across imports.
                    // With a chart change the row is dropped without a note.
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (!double.TryParse(Sachkonto.KONTO, out double YYY))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(Sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv) { continue; }
                    }
                    Sachkonto.KURZBEZ = item[1].Replace("\"", "");
                    Sachkonto.BEZEICHNUNG = item[1].Replace("\"", "");

                    // A dotted number such as "1200.5" splits into main account "1200" and
                    // sub-account "5". The sub-account becomes an Unterkonto that keeps the name,
                    // and the general ledger record is left with empty names.
                    string[] SachkontoNummer = Sachkonto.KONTO.Split('.');
                    if (SachkontoNummer.Length > 1)
                    {
                        Sachkonto.KONTO = SachkontoNummer[0];

                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, SachkontoNummer[1], Sachkonto.BEZEICHNUNG, SachkontoNummer[0]);

                        Sachkonto.KURZBEZ = "";
                        Sachkonto.BEZEICHNUNG = "";
                    }

                    // Number extension applies only to a numeric account number.
                    if (double.TryParse(Sachkonto.KONTO, out _))
                    {
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                    }
                    // Example: with a multiplier of 10 and customers starting at 100000, old
                    // account 4800 gives 48000 and stays a general ledger account. Old account
                    // 12000 gives 120000 and falls into the branches below. A non-numeric old
                    // number makes Convert.ToInt64 throw and sends the row to the catch.
                    if (Convert.ToInt64(Sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        Sachkonto.TypKonto = "S";
                        // The same Sachkonto object is added here and again below. The Distinct
                        // after the loop reduces the two entries to one.
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);

                        // The sub-account is added only when its SATZARTUKTO is "UK".
                        if (Unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                        }

                        Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        Saldo.TypKonto = "S";
                        Saldo.AltKonto = Sachkonto.AltKonto;
                        Saldo.KONTO = Sachkonto.KONTO;
                        Saldo.BEZEICHNUNG = Sachkonto.BEZEICHNUNG;
                        Saldo.EbSoll = Convert.ToDouble(item[3].Replace("\"", "").Replace(".", ","));
                        Saldo.EbHaben = Convert.ToDouble(item[4].Replace("\"", "").Replace(".", ","));
                        // EbSaldo is debit minus credit, rounded to cents: 1500.00 minus 250.40
                        // gives 1249.60.
                        Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);
                        Saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ","));
                        Saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoLetzterMonat(Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ",")), faktoren);
                        Saldo.SaldoJahrSoll = Convert.ToDouble(item[7].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoJahrHaben = Convert.ToDouble(item[8].Replace("\"", "").Replace(".", ","));
                        // EndSaldo is year debit minus year credit, and JahrBewegung is the change
                        // since opening. An end balance of 2000.00 and an opening balance of
                        // 1249.60 give 750.40.
                        Saldo.EndSaldo = Math.Round(Saldo.SaldoJahrSoll - Saldo.SaldoJahrHaben, 2);
                        Saldo.JahrBewegung = Math.Round(Saldo.EndSaldo - Saldo.EbSaldo, 2);

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldo);
                    }
                    else if (Convert.ToInt64(Sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(Sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // Customer branch: the scaled old number lies above the general ledger
                        // range and below the supplier start. The number is converted again with
                        // the person-account rules instead of reusing the general ledger
                        // conversion.
                        Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Personenkonto.TypKonto = "D";
                        Personenkonto.AltKonto = item[0].Replace("\"", "");
                        Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A multiplier above 1 scales the converted number; for example, 12345
                        // times 10 gives 123450.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Personenkonto.KONTO = System.Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // A number outside the customer range after scaling opens
                        // Error_Multiplizieren. OK notes the account in the static hint list and
                        // skips the row. Any other answer ends the whole import here and leaves
                        // all lists unsorted.
                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                           Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            DialogResult result = Personenkonto.Error_Multiplizieren("Debitoren");
                            if (result == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto); }
                            else { return; }
                            continue;
                        }
                        Personenkonto.KURZBEZ = item[1].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG2 = item[1].Replace("\"", "");
                        Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        Saldo.TypKonto = "D";
                        Saldo.AltKonto = Personenkonto.AltKonto;
                        Saldo.KONTO = Personenkonto.KONTO;
                        Saldo.BEZEICHNUNG = Sachkonto.BEZEICHNUNG;
                        Saldo.EbSoll = Convert.ToDouble(item[3].Replace("\"", "").Replace(".", ","));
                        Saldo.EbHaben = Convert.ToDouble(item[4].Replace("\"", "").Replace(".", ","));
                        Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);
                        Saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ","));
                        Saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoLetzterMonat(Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ",")), faktoren);
                        Saldo.SaldoJahrSoll = Convert.ToDouble(item[7].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoJahrHaben = Convert.ToDouble(item[8].Replace("\"", "").Replace(".", ","));
                        Saldo.EndSaldo = Math.Round(Saldo.SaldoJahrSoll - Saldo.SaldoJahrHaben, 2);
                        Saldo.JahrBewegung = Math.Round(Saldo.EndSaldo - Saldo.EbSaldo, 2);
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Personenkonto);
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldo);
                    } //Kreditoren
                    else
                    {
                        // Every number not caught by the two tests above is treated as a supplier.
                        // This branch mirrors the customer branch but checks against the supplier
                        // range.
                        Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Personenkonto.TypKonto = "K";
                        Personenkonto.AltKonto = item[0].Replace("\"", "");
                        Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Personenkonto.KONTO = System.Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                           Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            DialogResult result = Personenkonto.Error_Multiplizieren("Kreditoren");
                            if (result == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto); }
                            else { return; }
                            continue;
                        }
                        Personenkonto.KURZBEZ = item[1].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG2 = item[1].Replace("\"", "");
                        Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        Saldo.TypKonto = "K";
                        Saldo.AltKonto = Personenkonto.AltKonto;
                        Saldo.KONTO = Personenkonto.KONTO;
                        Saldo.BEZEICHNUNG = Sachkonto.BEZEICHNUNG;
                        Saldo.EbSoll = Convert.ToDouble(item[3].Replace("\"", "").Replace(".", ","));
                        Saldo.EbHaben = Convert.ToDouble(item[4].Replace("\"", "").Replace(".", ","));
                        Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);
                        Saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ","));
                        Saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoLetzterMonat(Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ",")), Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ",")), faktoren);
                        Saldo.SaldoJahrSoll = Convert.ToDouble(item[7].Replace("\"", "").Replace(".", ","));
                        Saldo.SaldoJahrHaben = Convert.ToDouble(item[8].Replace("\"", "").Replace(".", ","));
                        Saldo.EndSaldo = Math.Round(Saldo.SaldoJahrSoll - Saldo.SaldoJahrHaben, 2);
                        Saldo.JahrBewegung = Math.Round(Saldo.EndSaldo - Saldo.EbSaldo, 2);
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(Personenkonto);
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldo);
                    }
                }
                catch (Exception ex)
                {
                    // An exception in a row goes to ErrorResult with the row counter. "OK" moves
                    // on to the next row; any other answer stops the import before sorting.
                    if (Sachkonto.ErrorResult(ex, i).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            TORDEREL_Sachlist_.Clear();
            try
            {
                // Each list is sorted by numeric account number and then reduced with Distinct,
                // which keeps the first of each group of equal entries in sorted order. A
                // non-numeric KONTO throws, and the catch leaves that list and every later list in
                // insertion order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO)).ToList();

                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();

                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();

                thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Imports the account-sheet postings, one Buchung per data row. Columns: 0 account, 2
        /// date, 3 voucher number, 4 text, 5 counter account, 6/7 debit/credit, 8 to 10 free
        /// fields, 12 posting record number. Rows for skipped accounts and rows with a zero amount
        /// are left out without a note; rows that fail go to ErrorResult. Rejected accounts go to
        /// the static posting hint list.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules: a point is the decimal separator, and
            // "1,234.56" reads as 1234.56 whatever the machine culture.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");

            List<string[]> TORDEREL_Buchung_List_ = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i = 0;
            foreach (string[] item in TORDEREL_Buchung_List_.Skip(1))
            {
                i++;
                Buchung Buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Dashes in the date become dots before Convert.ToDateTime parses it with the
                    // current culture. An unreadable date throws, and the row goes to ErrorResult.
                    Buchung.BUCHUNGSDATUMTAG = item[2].Replace("\"", "").Replace("-", ".");
                    // The fiscal-year month is counted from Wj_Beginn, while the two fields below
                    // keep the calendar month and year.
                    Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);
                    Buchung.KaldenderJahrMonat = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchung.AltKonto = item[0].Replace("\"", "");
                    // Same leading-zero removal as in Sachkontenstamm, so "0480" is checked and
                    // converted as "480".
                    if (double.TryParse(Buchung.AltKonto, out double XXX))
                    {
                        Buchung.AltKonto = XXX.ToString();
                    }
                    bool SkipKonto = false;
                    // SkipKonto_Check gets the whole-number form for numeric accounts and the raw
                    // text otherwise. A skipped account produces neither a posting nor a note.
                    if (double.TryParse(Buchung.AltKonto, out _))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                    }
                    else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); }
                    if (SkipKonto) { continue; }

                    // Ermitteln_Konto derives the new account from faktoren and the old chart and
                    // may fill the Unterkonto. When it sets Abgelehnt, the posting goes to the
                    // static hint list instead of the import.
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }


                    Buchung.BELEGDATUM = item[2].Replace("\"", "").Replace("-", ".");
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.BELEGNR = item[3].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = item[4].Replace("\"", "").Replace(";", "");
                    Buchung.AltGegenkonto = item[5].Replace("\"", "");
                    // A posting without a counter account is booked against the configured
                    // clearing account.
                    if (Buchung.AltGegenkonto == "")
                    {
                        Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    // A failed amount parse shows the unreadable value in an error box, and the
                    // row is skipped.
                    try
                    {
                        Buchung.BetragSoll = Convert.ToDouble(item[6].Replace("\"", ""), culture) * 1;
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("Fehler Betrag Soll " + item[6].Replace("\"", ""), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }
                    try
                    {
                        Buchung.BetragHaben = Convert.ToDouble(item[7].Replace("\"", ""), culture) * 1;
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("Fehler Betrag Haben " + item[7].Replace("\"", ""), "Kristischer Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }
                    // BETRAG is signed debit minus credit: a credit of 120.50 with no debit gives
                    // -120.50. Postings that net to zero are dropped.
                    Buchung.BETRAG = Math.Round(Buchung.BetragSoll - Buchung.BetragHaben, 2);
                    if (Buchung.BETRAG == 0) { continue; }
                    // The first free field keeps the old counter account, or the clearing account
                    // number when the column was empty.
                    Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
                    Buchung.BU_FREIESFELD2 = item[8].Replace("\"", "");
                    Buchung.BU_FREIESFELD3 = item[9].Replace("\"", "");
                    Buchung.BU_FREIESFELD4 = item[10].Replace("\"", "");
                    Buchung.Buchungssatznummer = item[12].Replace("\"", "");

                    // The account type comes from the old number times
                    // Multiplikator_Personenkonten, checked against inclusive ranges: the customer
                    // range gives D, the supplier range gives K, and anything else gives S. For
                    // example, with multiplier 1 and customers from 10000 to 69999, old account
                    // 12000 is D.
                    if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        Buchung.TypKonto = "D";
                    }
                    else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        Buchung.TypKonto = "K";
                    }
                    else
                    {
                        Buchung.TypKonto = "S";
                    }
                    // KontenblattGegenkonto needs a numeric old counter account. A non-numeric one
                    // throws, and the posting is not added.
                    Buchung.KontenblattGegenkonto(Convert.ToInt64(Buchung.AltGegenkonto), Buchung.BETRAG, faktoren);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    if (Buchung.ErrorResult(ex, i).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            TORDEREL_Buchung_List_.Clear();
        }
        /// <summary>
        /// Builds postings from the balance list instead of importing them. Each row yields up to
        /// three Buchung records. A nonzero opening balance gives one in month 1 against the
        /// matching opening-balance account. Nonzero columns 5 and 6 each give one against the
        /// clearing account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> list = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int i = 0;
            foreach (string[] item in list.Skip(1))
            {
                i++;
                Sachkonto Sachkonto = new Sachkonto();
                Personenkonto Personenkonto = new Personenkonto();
                Saldo Saldo = new Saldo();
                Buchung Buchung = new Buchung();
                Unterkonto Unterkonto = new Unterkonto();

                // Always 0 here, so every generated posting gets BUCHUNGSKREIS 0.
                int Buchungskreis = 0;

                string SaldenKreditorenKonto = string.Empty;
                string SaldenDebitorenKonto = string.Empty;
                string SaldenSachkonto = string.Empty;
                try
                {
                    Buchung.AltKonto = item[0].Replace("\"", string.Empty);
                    if (double.TryParse(Buchung.AltKonto, out double XXX))
                    {
                        Buchung.AltKonto = XXX.ToString();
                    }
                    bool SkipKonto = false;
                    if (double.TryParse(Buchung.AltKonto, out _))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                    }
                    else { SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto); }
                    if (SkipKonto) { continue; }

                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }

                    // These strings keep the results of the first Ermitteln_Konto call, because
                    // Buchung is replaced by a fresh object for each generated posting. In order,
                    // they hold the old account, the new account and UKONTO_KONTO.
                    SaldenSachkonto = Buchung.AltKonto;
                    SaldenDebitorenKonto = Buchung.KONTO;
                    SaldenKreditorenKonto = Buchung.UKONTO_KONTO;
                    // Rows whose new account equals one of the three opening-balance accounts
                    // produce no postings at all.
                    if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }

                    // Columns 3 and 4 use the same point-to-comma handling as Sachkontenstamm. A
                    // debit of 1500.00 and a credit of 250.40 give an opening posting of 1249.60.
                    Saldo.EbSoll = Convert.ToDouble(item[3].Replace("\"", "").Replace(".", ","));
                    Saldo.EbHaben = Convert.ToDouble(item[4].Replace("\"", "").Replace(".", ","));
                    Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);
                    if (Saldo.EbSaldo != 0)
                    {
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = Buchungskreis;
                        // Opening postings carry BUCHUNGSSL "7", and the monthly ones below carry
                        // "4".
                        Buchung.BUCHUNGSSL = "7";
                        Buchung.AltKonto = SaldenSachkonto;
                        Buchung.KONTO = SaldenDebitorenKonto;
                        Buchung.UKONTO_KONTO = SaldenKreditorenKonto;
                        // The counter account is chosen by range. A scaled old number up to
                        // Bis_Sachkonten uses Sv_Sach, one inside the customer range uses Sv_Deb,
                        // and anything else uses Sv_Kred. The first test scales with
                        // Multiplikator_Sachkonten, the second with Multiplikator_Personenkonten.
                        if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); ;
                        }
                        else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                                 Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else { Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); }

                        Buchung.BETRAG = Saldo.EbSaldo;
                        // Opening postings always fall in fiscal month 1 and are dated by
                        // BuchungsMonat(1). The voucher number is the new account, an underscore
                        // and the month, for example "1200_1".
                        Buchung.WjMonat = 1;
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                        Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                    Saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", "").Replace(".", ","));
                    // A nonzero column 5 gives a positive posting against the clearing account.
                    // Its month comes from Saldo_LetzterMonat_WjMonat, which receives the fresh
                    // Buchung's WjMonat and faktoren.
                    if (Saldo.JvkzSoll != 0)
                    {
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = Buchungskreis;
                        Buchung.BUCHUNGSSL = "4";
                        Buchung.AltKonto = SaldenSachkonto;
                        Buchung.KONTO = SaldenDebitorenKonto;
                        Buchung.UKONTO_KONTO = SaldenKreditorenKonto;
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        Buchung.BETRAG = Saldo.JvkzSoll;
                        Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                        Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    }
                    Saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "").Replace(".", ","));
                    if (Saldo.JvkZHaben != 0)
                    {
                        Buchung = new Buchung();
                        Unterkonto = new Unterkonto();
                        Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchung.BUCHUNGSKREIS = Buchungskreis;
                        Buchung.BUCHUNGSSL = "4";
                        Buchung.AltKonto = SaldenSachkonto;
                        Buchung.KONTO = SaldenDebitorenKonto;
                        Buchung.UKONTO_KONTO = SaldenKreditorenKonto;
                        Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // Column 6 is booked with the opposite sign against the same clearing
                        // account, so 300 becomes -300.
                        Buchung.BETRAG = Saldo.JvkZHaben * (-1);
                        Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);
                        Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                        Buchung.KaldenderJahrMonat = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchung.KaldenderJahrJahr = Convert.ToDateTime(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                        Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
                        Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception ex)
                {
                    // The exception is reported through whichever Buchung is current at that
                    // moment, which may be one of the generated postings. "OK" continues with the
                    // next row; anything else stops and drops the remaining rows.
                    if (Buchung.ErrorResult(ex, i).ToString() == "OK") { continue; }
                    else { return; }
                }
            }
            list.Clear();
        }
    }
}
