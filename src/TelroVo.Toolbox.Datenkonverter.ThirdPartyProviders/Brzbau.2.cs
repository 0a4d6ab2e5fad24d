/*
 * Imports a semicolon-separated CSV accounting export and fills the shared
 * ThirdPartyProvidersImport object with client, account, booking and balance data. The interface
 * members tell the host which import areas to offer, and they recognise the export by three file
 * names. MandantenstammAusWirtschaftsjahr reads the client record from firmen.csv and can overlay
 * it with a saved client file. DatenEinlesen collects the lines of each known file and runs the
 * general ledger, debtor and creditor steps. It then runs either single bookings or bookings built
 * from balance lists, depending on the booking mode, and finally the balance lists. Each step maps
 * old account numbers through kontenrahmen_Alt, checks them against ranges in faktoren, and lets
 * the user skip a line or stop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using Encoding = System.Text.Encoding;
using SearchOption = System.IO.SearchOption;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for this export. Most properties below return fixed values
    /// that tell the host which areas and options to offer. Only Automatically,
    /// Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding have setters and can be
    /// changed from outside.
    /// </summary>
    internal class Brzbau : IThirdPartyProvider
    {
        #region Interface
        /// <summary>
        /// The preparation mode as text. It matches the name of KontenModi.Verrechnungskonto, the
        /// mode in which DatenEinlesen builds bookings from balance lists instead of reading
        /// buchungen.csv.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Cost centre handling is reported as on. Buchungen fills KOST1 and GKOST1 from column 10,
        /// mapped through Dict_Kost1 where a key exists.
        /// </summary>
        public bool Controlling_Verwaltung => true;
        /// <summary>
        /// Tax key handling is reported as off. No tax column is read: column 3 of the booking file
        /// serves only as the debit/credit marker, and BUCHUNGSSL is set to 4 or 7 by the
        /// carry-forward checks.
        /// </summary>
        public bool Steuerschluessel_Verwaltung => false;


        /// <summary>
        /// Fixed asset import is neither offered nor preselected, and DatenEinlesen reads no asset
        /// file.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;

        /// <summary>
        /// Bookings are offered and preselected. DatenEinlesen reads buchungen.csv only while
        /// faktoren.Chk_Buchungen is set.
        /// </summary>
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;

        /// <summary>
        /// Debtor master data is offered and preselected; debitoren.csv is read only while
        /// faktoren.Chk_Debitoren is set.
        /// </summary>
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;

        /// <summary>
        /// General ledger accounting as a whole is offered and preselected.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;

        /// <summary>
        /// Creditor master data is offered and preselected; kreditoren.csv is read only while
        /// faktoren.Chk_Kreditoren is set.
        /// </summary>
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;

        /// <summary>
        /// Client import is checked but not enabled, so the user sees it selected and cannot switch
        /// it off.
        /// </summary>
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;

        /// <summary>
        /// Open item lists are neither offered nor selected, and no open item file is read.
        /// </summary>
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;

        /// <summary>
        /// General ledger master data is offered and preselected; sachkonten.csv is read only while
        /// faktoren.Chk_Sachkonten is set.
        /// </summary>
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;

        /// <summary>
        /// One checkbox covers both balance files. DatenEinlesen reads
        /// sachkontenjahresverkehrszahlen.csv and personenkontenverkehrszahlen.csv only while
        /// faktoren.Chk_Saldenlisten is set.
        /// </summary>
        public bool chk_SaldenListen_Enabled => true;
        public bool chk_SaldenListen_Checked => true;

        /// <summary>
        /// Document preparation is reported as unsupported; no document files are read.
        /// </summary>
        public bool Dokumente_Aufbereiten => false;

        /// <summary>
        /// Free fields are reported as supported. Buchungen writes the old counter account text to
        /// BU_FREIESFELD1 and column 11 to BU_FREIESFELD2.
        /// </summary>
        public bool FreieFelder => true;

        /// <summary>
        /// The skip list is active by default. Buchungen and both balance-list booking builds call
        /// kontenrahmen_Alt.SkipKonto_Check on each old account before mapping it.
        /// </summary>
        public bool skipKonten_Standard => true;

        /// <summary>
        /// Account prefixes are switched off. The four prefix checkbox flags below are all false
        /// and both prefix values are zero, so no prefix setting is offered.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;

        /// <summary>
        /// Zero prefix values for debtors and creditors, consistent with prefixes being switched
        /// off.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// The only checkbox-style flag with a setter; it starts enabled.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Files are read as Windows-1252.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// ToString is not overridden in this class, so this returns the full type name. Callers
        /// here take the part after the last dot, giving "Brzbau", as the provider name.
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Only recognises the export when company, booking and general ledger balance files are
        /// all present. The match ignores case and the folder.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names are lower case because each file name is lowered before the comparison, so
            // "Firmen.CSV" also matches.
            var firmen = "firmen.csv";
            var buchungen = "buchungen.csv";
            var saldenliste = "sachkontenjahresverkehrszahlen.csv";

            var resFirmen = false;
            var resBuchungen = false;
            var resSaldenliste = false;

            // Paths may come in any order and duplicates do no harm. An empty sequence leaves all
            // three flags false and returns false.
            foreach (var s in FremdanbieterInfos)
            {
                // FileInfo only splits the path here, so Name is the bare file name and the folder
                // plays no part in the match.
                var fi = new FileInfo(s);

                if (fi.Name.ToLower().Equals(firmen)) resFirmen = true;

                if (fi.Name.ToLower().Equals(buchungen)) resBuchungen = true;

                if (fi.Name.ToLower().Equals(saldenliste)) resSaldenliste = true;
            }

            // Extra files such as debitoren.csv are allowed. With only two of the three names
            // present, the result is false.
            return resFirmen && resBuchungen && resSaldenliste;
        }

        /// <summary>
        /// A fresh list is built on each call, so callers cannot change the answer by editing the
        /// returned list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // The only provider name this class answers to in SetControls.
            var output = new List<string> {"BRZ-Bau"};

            return output;
        }

        /// <summary>
        /// Returns true only on an exact, case-sensitive match with an entry of EmbeddedProvider;
        /// "brz-bau", null or any other text gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var result = false;

            var provider = EmbeddedProvider();

            // With a single entry, the loop and the break amount to one string comparison.
            foreach (var s in provider)
                if (s == ProviderName)
                {
                    result = true;
                    break;
                }


            return result;
        }
        #endregion


        #region Mandantenstamm


        /// <summary>
        /// In manual mode the folder is checked first and the user may cancel. Otherwise the
        /// company file is read directly. More than one company file below the path is an error:
        /// the returned entry has an empty client number and Result false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum,
            string ErkennungArt, Faktoren faktoren)
        {
            // Analyse supplies both the manual folder check and the error dialog used when that
            // check fails.
            var CA = new Analyse();
            // Each path that reaches a return adds exactly one Mandantenstamm, so callers receive
            // a one-element list.
            var ListeGefundeneMandanten = new List<Mandantenstamm>();
            FileInfo fi;
            string originalFile;
            var listeErstenZeilenImport = new List<string>();

            // This single result object is written first by the manual check, then by the company
            // file, and finally by the saved client file, in that order.
            var mandantenstamm = new Mandantenstamm();


            // The comparison is exact: only "manuell" triggers the manual check. Any other value,
            // null included, is treated as automatic and sets Result to true.
            if (ErkennungArt == "manuell")
            {
                // In manual mode, Result comes from this call alone; the branch below reads it to
                // decide between the error dialog and reading the company file.
                CA.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (!mandantenstamm.Result)
            {
                // When the error dialog returns OK, the client number is emptied and the list is
                // returned at once, so the saved client file is not applied.
                if (CA.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    ListeGefundeneMandanten.Add(mandantenstamm);
                    return ListeGefundeneMandanten;
                }
            }
            else
            {
                var listeOriginalFileFirmen = new List<string>();
                // The search runs through all subfolders of PathZeitraum, so a company file in any
                // subfolder counts towards the total.
                listeOriginalFileFirmen = Directory.EnumerateFiles(PathZeitraum, "firmen.csv".ToLower(), SearchOption.AllDirectories).ToList();
                // More than one hit means several periods lie below the path.
                // Error_AnzahlJahre_Result receives the count and the short provider name for its
                // message.
                if (listeOriginalFileFirmen.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(listeOriginalFileFirmen.Count, NameDerKlasse.Split('.').Last()).ToString();
                    listeOriginalFileFirmen.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    ListeGefundeneMandanten.Add(mandantenstamm);
                    return ListeGefundeneMandanten;
                }

                try
                {
                    // The folder is searched a second time. After the count check, this loop sees
                    // at most one file; with none, the object keeps Result true and no client
                    // number.
                    foreach (var ersteEbeneFiles in Directory.EnumerateFiles(PathZeitraum, "firmen.csv".ToLower(), SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(ersteEbeneFiles);
                        var fileName = fi.Name.ToLower();
                        // The full path is kept only to read the file; the folder itself goes to
                        // PathOriginalFibu below.
                        originalFile = fi.FullName;

                        try
                        {
                            // The whole file is read with the class encoding. If reading or a
                            // later line fails, the inner catch shows a message and the values
                            // from earlier lines remain.
                            listeErstenZeilenImport = File.ReadAllLines(originalFile, encoding).ToList();
                            // Every line overwrites the same object, so the last line of the
                            // company file wins.
                            for (var i = 0; i < listeErstenZeilenImport.Count; i++)
                            {
                                // Columns come from a plain split on ';' with no quote handling;
                                // quotes are stripped field by field afterwards.
                                var split = listeErstenZeilenImport[i].Split(';');

                                // The client number goes through Int64, so "0042" becomes "42". A
                                // non-numeric value throws and only shows a message.
                                mandantenstamm.Mandantennummer = Convert.ToInt64(split[0].Replace("\"", "")).ToString();
                                // Column 1 is used for both the full name and the short name.
                                mandantenstamm.Name1 = split[1].Replace("\"", "");
                                mandantenstamm.Kurzbezeichnung = split[1].Replace("\"", "");

                                // Column 2 is not read; the town is taken from column 3.
                                mandantenstamm.Ort = split[3].Replace("\"", "");

                                // PathOriginalFibu is the folder that holds firmen.csv, which can
                                // lie below PathZeitraum.
                                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                // Like in the count check, the provider is the last dot-separated
                                // part of the type name.
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show(exception.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK,
                                MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception exception)
                {
                    MessageBox.Show(exception.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
                }
            }

            // The saved-file search runs on every path that reaches this point, including a failed
            // manual check whose dialog answer was not OK. It is outside any try block, so an
            // exception from the directory search reaches the caller.
            var listeOriginalFileMandantenstamm = new List<string>();
            listeOriginalFileMandantenstamm =
                Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // A saved client file, where present, is applied over the values read from the company
            // file.
            if (listeOriginalFileMandantenstamm.Count > 0)
            {
                // MandantenstammGespeichert receives the object and every path found, so several
                // saved files in subfolders are all handed over.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listeOriginalFileMandantenstamm);
            }

            // Result stays true after a successful read; only the paths above that return early
            // set an empty client number.
            ListeGefundeneMandanten.Add(mandantenstamm);
            return ListeGefundeneMandanten;
        }

        #endregion


        /// <summary>
        /// Reads every known CSV under the import path, including subfolders. A later file with the
        /// same name replaces an earlier one. Files whose checkbox is off stay as empty lists, so
        /// the steps below run over nothing.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;

            // These lists go to the step methods at the end. An empty list makes a step add
            // nothing, though the debtor, creditor and balance steps still re-sort their target
            // lists.
            var listeFirmen = new List<string>();
            var listeSachkonten = new List<string>();
            var listeDebitoren = new List<string>();
            var listeKreditoren = new List<string>();
            var listeBuchungen = new List<string>();
            var listeSaldoSachkonten = new List<string>();
            var listeSaldoPersonenkonten = new List<string>();

            var originalSachkonten = string.Empty;
            var originalDebitoren = string.Empty;
            var originalKreditoren = string.Empty;
            var originalBuchungen = string.Empty;
            var originalSaldoSachkonten = string.Empty;
            var originalSaldoPersonenkonten = string.Empty;

            // Every CSV below Path_Import is visited. Names are lowered before the comparisons, so
            // "Buchungen.CSV" matches "buchungen.csv"; files with other names are ignored.
            foreach (var fileName in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(fileName);
                var name = fi.Name.ToLower();

                // Each branch stores the path and reads the file only while its checkbox is on;
                // with the checkbox off, the matching list stays empty.
                if (name.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        originalSachkonten = fi.FullName;

                        try
                        {
                            listeSachkonten = File.ReadAllLines(originalSachkonten, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            // A read failure only shows a message; the list stays empty and the
                            // import goes on without that file.
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Equals("debitoren.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        originalDebitoren = fi.FullName;

                        try
                        {
                            listeDebitoren = File.ReadAllLines(originalDebitoren, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Equals("kreditoren.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        originalKreditoren = fi.FullName;

                        try
                        {
                            listeKreditoren = File.ReadAllLines(originalKreditoren, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Equals("buchungen.csv"))
                {
                    // buchungen.csv is read in every booking mode, although only Standard mode
                    // passes it on to Buchungen.
                    if (faktoren.Chk_Buchungen)
                    {
                        originalBuchungen = fi.FullName;

                        try
                        {
                            listeBuchungen = File.ReadAllLines(originalBuchungen, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Equals("sachkontenjahresverkehrszahlen.csv"))
                {
                    // Both balance files depend on Chk_Saldenlisten. With it off,
                    // Verrechnungskonto mode has no balance lines and therefore creates no
                    // bookings.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        originalSaldoSachkonten = fi.FullName;

                        try
                        {
                            listeSaldoSachkonten = File.ReadAllLines(originalSaldoSachkonten, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Sachkonten",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (name.Equals("personenkontenverkehrszahlen.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        originalSaldoPersonenkonten = fi.FullName;

                        try
                        {
                            listeSaldoPersonenkonten = File.ReadAllLines(originalSaldoPersonenkonten, encoding).ToList();
                        }
                        catch (Exception exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Personen",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Hand);
                        }
                    }
                }
            }

            // Master data first, then bookings. The booking mode decides between single bookings
            // and bookings built from balance lists. The balance lists are read in both modes.
            Sachkonten(listeSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // Debtors and creditors only append to and re-sort their own lists; they do not depend
            // on the general ledger step before them.
            Debitoren(listeDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            Kreditoren(listeKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Other modes create no bookings at all.
            if (faktoren.Aufbereitung_Buchungssatz == (int) ApplicationParameter.Communication.KontenModi.Standard)
            {
                Buchungen(listeBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz ==
                     (int) ApplicationParameter.Communication.KontenModi.Verrechnungskonto)
            {
                // Both balance-list builds append to the same ListeBuchung, the general ledger
                // rows first and the personal account rows after them.
                Buchungen_SaldenlisteSachkonten(listeSaldoSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Buchungen_SaldenlistePersonen(listeSaldoPersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Balance lists are built in every mode, Standard included, provided their files were
            // read.
            SaldenlisteSachkonten(listeSaldoSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            SaldenlistePersonen(listeSaldoPersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        /// <summary>
        /// Turns debtor lines into Personenkonto entries. Column 1 is mapped through the old chart,
        /// the result is checked against the new debtor range, and ListeStammDebitoren is sorted by
        /// account at the end, unless the user cancels.
        /// </summary>
        private void Debitoren(List<string> listeOriginalDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each line is parsed on its own. If quoted-field parsing throws, the line is parsed
            // again without quote handling, so a line with a stray quote still yields fields.
            for (var d = 0; d < listeOriginalDebitoren.Count - 1; d++)
            {
                // A new Personenkonto is created for each line, so each rejected or listed account
                // is its own object in the hint list.
                var pk = new Personenkonto();
                string[] line;


                try
                {
                    using (var input = new StringReader(listeOriginalDebitoren[d]))
                    {
                        // Each line gets its own parser. With quotes enabled, an unbalanced quote
                        // raises a MalformedLineException, which sends the line to the plain parse
                        // below. For an empty line ReadFields returns null, and the indexing
                        // further down then throws into the catch that asks the user.
                        var parser = new TextFieldParser(input);
                        parser.Delimiters = new[] {";"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    // Without quote handling the line splits on every ';', including those inside
                    // quotes, and quote characters stay in the fields for the Replace calls to
                    // strip.
                    using (var input = new StringReader(listeOriginalDebitoren[d]))
                    {
                        var parser = new TextFieldParser(input);
                        parser.Delimiters = new[] {";"};
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;

                        line = parser.ReadFields();
                    }
                }


                try
                {
                    // Master records are dated at the fiscal year start and carry the new client
                    // number, not the one in the file.
                    pk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 1 holds the old personal account; quotes left by the plain parse are
                    // removed here.
                    pk.AltKonto = line[1].Replace("\"", "");


                    // Normalises the old account as in the booking import: "00456" becomes "456".
                    // Text that is not a number stays as it is.
                    if (double.TryParse(pk.AltKonto, out var iSize))
                    {
                        pk.AltKonto = iSize.ToString();
                    }

                    // The normalised old number is mapped to the new chart, and KrWechselAktiv is
                    // passed through unchanged; the result is text and may be non-numeric.
                    pk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pk.AltKonto, faktoren.KrWechselAktiv);
                    // A mapped account that is not numeric cannot be checked against ranges. With
                    // a chart-of-accounts switch off it is listed as rejected; with the switch on
                    // it is dropped silently.
                    if (double.TryParse(pk.KONTO, out var iSize1))
                    {
                     
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            pk.Abgelehnt = true;
                            // Liste_Hinweis_Konten_Personenkonten is accessed through the type
                            // name, so it is static and collects entries across instances and
                            // calls.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                            continue;

                          
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;
                          
                        }
                    }


                    //Multiplikation
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // Example: mapped account 1234 with multiplier 10 becomes 12340; a
                        // multiplier of 1 or less leaves it as it is. A decimal text such as
                        // "1234.5" passes double.TryParse but makes Convert.ToInt64 throw, which
                        // ends in the catch.
                        pk.KONTO = Convert.ToString(Convert.ToInt64(pk.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Accounts outside the debtor range ask the user. OK lists the account and
                    // continues; any other answer stops the whole debtor import and skips the
                    // final sort.
                    if (Convert.ToInt64(pk.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                        Convert.ToInt64(pk.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (pk.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                            continue;
                        }

                        return;
                    }

					// Column 6 supplies short name, name and second name alike.
					pk.KURZBEZ = line[6].Replace("\"", "");
                    pk.BEZEICHNUNG = line[6].Replace("\"", "");
                    pk.BEZEICHNUNG2 = line[6].Replace("\"", "");

                    // "D" marks the entry as a debtor, matching the value Buchungen assigns to
                    // bookings in the debtor range.
                    pk.TypKonto = "D";


                    // Only accounts that passed the numeric check and the range check reach the
                    // master list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(pk);
                }
                catch (Exception exception)
                {
                    // On an error the user decides: OK skips this line, anything else ends the
                    // import without sorting.
                    if (pk.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    return;
                }
            }

            //Sortieren
            var orderedList = thirdPartyProvidersImport.ListeStammDebitoren
                .OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));

            // The sort parses KONTO once more; every entry added above already passed
            // Convert.ToInt64 in the range check.
            thirdPartyProvidersImport.ListeStammDebitoren = orderedList.ToList();
        }

        /// <summary>
        /// Creditor counterpart of Debitoren. Column 1 is the account, column 8 the name; the new
        /// creditor range is checked and ListeStammKreditoren is sorted by account at the end.
        /// </summary>
        private void Kreditoren(List<string> listeOriginalKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same two-pass parsing as the debtor import: quoted first, plain on failure.
            for (var d = 0; d < listeOriginalKreditoren.Count - 1; d++)
            {
                var pk = new Personenkonto();
                string[] line;


                try
                {
                    // An unbalanced quote throws here and leads to the plain parse in the catch;
                    // an empty line yields null fields and fails later in the second try.
                    using (var input = new StringReader(listeOriginalKreditoren[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    // The plain parse splits on every ';' and keeps quotes, which the Replace
                    // calls strip.
                    using (var input = new StringReader(listeOriginalKreditoren[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }


                try
                {
                    pk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    pk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 1 holds the old creditor account, the same column as for debtors.
                    pk.AltKonto = line[1].Replace("\"", "");


                    if (double.TryParse(pk.AltKonto, out var iSize))
                    {
                        pk.AltKonto = iSize.ToString();
                    }

                    // Creditors use the same personal-account mapping as debtors; the range check
                    // below is what separates them.
                    pk.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(pk.AltKonto, faktoren.KrWechselAktiv);
                    if (double.TryParse(pk.KONTO, out var iSize1))
                    {
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            pk.Abgelehnt = true;
                            // Rejected creditors join the same static hint list as rejected
                            // debtors.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;

                        }
                    }


                    //Multiplikation
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // The same personal-account multiplier as for debtors, e.g. 7001 times 10
                        // gives 70010 before the range check.
                        pk.KONTO = Convert.ToString(Convert.ToInt64(pk.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Same rule as for debtors, using the creditor range. A cancel stops the
                    // creditor import.
                    if (Convert.ToInt64(pk.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                        Convert.ToInt64(pk.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (pk.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(pk);
                            continue;
                        }

                        return;
                    }

					// Creditor names come from column 8, not column 6 as for debtors.
					pk.KURZBEZ = line[8].Replace("\"", "");
                    pk.BEZEICHNUNG = line[8].Replace("\"", "");
                    pk.BEZEICHNUNG2 = line[8].Replace("\"", "");


                    // "K" marks the entry as a creditor, the same value Buchungen uses for
                    // bookings in the creditor range.
                    pk.TypKonto = "K";


                    thirdPartyProvidersImport.ListeStammKreditoren.Add(pk);
                }
                catch (Exception exception)
                {
                    if (pk.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    return;
                }
            }

            //Sortieren
            var orderedList = thirdPartyProvidersImport.ListeStammKreditoren
                .OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));

            // The sort key conversion holds for every entry added above, since each passed
            // Convert.ToInt64 in the range check.
            thirdPartyProvidersImport.ListeStammKreditoren = orderedList.ToList();
        }

        /// <summary>
        /// Imports general ledger accounts. Column 1 is the old account and column 2 the name. A
        /// dotted mapped account gets a subaccount, numbers are extended, and accounts above the
        /// upper bound are dropped.
        /// </summary>
        private void Sachkonten(List<string> listeOriginalSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (var d = 0; d < listeOriginalSachkonten.Count - 1; d++)
            {
                // A fresh Unterkonto is made for each line; it is added only when the
                // dotted-account branch below marks it.
                var sk = new Sachkonto();
                var uk = new Unterkonto();
                string[] line;


                try
                {
                    using (var input = new StringReader(listeOriginalSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }


                try
                {
                    sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sk.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 1 is the old account number; the double round trip below drops
                    // leading zeros.
                    sk.AltKonto = line[1].Replace("\"", "");


                    if (double.TryParse(sk.AltKonto, out var iSize))
                    {
                        sk.AltKonto = iSize.ToString();
                    }

                    // The general ledger mapping may return a dotted value such as "4400.12",
                    // which the split further down handles.
                    sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto, faktoren.KrWechselAktiv);
                    if (double.TryParse(sk.KONTO, out var iSize1))
                    {
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            sk.Abgelehnt = true;
                            // Non-numeric mapped accounts go to the static general ledger hint
                            // list, separate from the personal-account one.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                        {
                            continue;

                        }
                    }


                    // Column 2 gives both the short name and the name; for a dotted account both
                    // are moved to the subaccount below.
                    sk.KURZBEZ = line[2].Replace("\"", "");
                    sk.BEZEICHNUNG = line[2].Replace("\"", "");

                    // A mapped account such as "4400.12" is split: 4400 stays the account and 12
                    // becomes a subaccount carrying the name. The main account then keeps empty
                    // names.
                    var sachKontoErmittlung = sk.KONTO.Split('.');
                    if (sachKontoErmittlung.Length > 1)
                    {
                        // Only the part before the first dot stays as KONTO; further dot-separated
                        // parts beyond index 1 are not used.
                        sk.KONTO = sachKontoErmittlung[0];

                        //create Unterkonto
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                            faktoren.Wj_Beginn,
                            sachKontoErmittlung[1], sk.BEZEICHNUNG, sachKontoErmittlung[0]);
                        sk.KURZBEZ = "";
                        sk.BEZEICHNUNG = "";
                    }

                    // Number extension only runs on a numeric account; Convert.ToInt64 below
                    // throws for the rest, which the catch reports.
                    if (double.TryParse(sk.KONTO, out var iSize2)) sk.Sachkonto_Nummern_Erweitern(sk, faktoren);


                    // Accounts above the general ledger upper bound are left out. No lower bound
                    // is checked.
                    if (Convert.ToInt64(sk.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                        continue;


                    sk.TypKonto = "S";

                    // The main account is added before its subaccount, so a dotted account adds
                    // one entry to each list.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
                    // A subaccount is only added when UnterkontoSachkontoErmitteln marked it with
                    // SATZARTUKTO "UK", so plain accounts add nothing.
                    if (uk.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                }
                catch (Exception exception)
                {
                    // On a cancel, break leaves the loop, unlike the debtor and creditor imports,
                    // which return.
                    if (sk.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    break;
                }


                //Sortieren
                var orderedList = thirdPartyProvidersImport.ListeStammSachkonten
                    .OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));

                thirdPartyProvidersImport.ListeStammSachkonten = orderedList.ToList();

                // Subaccount sorting is kept in its own try, so a non-numeric subaccount KONTO
                // only shows a message and leaves that list unsorted.
                try
                {
                    var orderedListUnterkonto = thirdPartyProvidersImport.ListeStammUnterkonten
                        .OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));

                    thirdPartyProvidersImport.ListeStammUnterkonten = orderedListUnterkonto.ToList();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message,
                        "Hinweis Sortieren Sachkonten");
                }
            }
        }

        /// <summary>
        /// Standard-mode booking import, one Buchung per line. Column 7 gives the month, 2 the
        /// account, 3 the debit/credit marker, 8 the counter account and 9 the amount. Column 10 is
        /// the cost centre, 11 to 13 free field, text and quantity, 15 the replacement account, 16
        /// the document number and 22 the currency. The list is not sorted.
        /// </summary>
        private void Buchungen(List<string> listeOriginalbuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (var d = 0; d < listeOriginalbuchungen.Count - 1; d++)
            {
                // uk is handed to Ermitteln_Konto, which may fill it for subaccounts of the booked
                // account.
                var bu = new Buchung();
                var uk = new Unterkonto();
                string[] line;

                try
                {
                    // Quote handling is off here, so quote characters stay in the fields; the
                    // per-column Replace calls below remove them.
                    using (var input = new StringReader(listeOriginalbuchungen[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalbuchungen[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }

                try
                {
                    //Mandant;Buchungskenner;Konto;Shl;Datum1;Datum2;Datum3;Monat;Gkt;Betrag;Kostenstelle;Freifeld1;Buchungstext;Kostmenge;Belegname;Variabler_Index;Belegnr;Gesellschafter;GkOld;Inventurnummer;Jahr;Prozent;Währungsid;BelegDatum;OPKey;Zusatzinfo;Menge;
                    bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 0 fills both the booking number and, for now, the document number;
                    // BELEGNR is overwritten from column 16 further down.
                    bu.Buchungssatznummer = line[0].Replace("\"", "");
                    bu.BELEGNR = line[0].Replace("\"", "");
                    // The month comes from column 7 parsed as a date; the booking date is then
                    // recomputed from that month through BuchungsMonat, so the day in the file is
                    // dropped. For example, 15.03. becomes month 3 and the date BuchungsMonat(3)
                    // returns.
                    bu.WjMonat = DateTime.Parse(line[7].Replace("\"", "")).Month;
                    bu.BUCHUNGSDATUMTAG =
                        faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                    // Calendar month and year are read back from the formatted booking date.
                    // ToShortDateString and DateTime.Parse both use the current culture, so the
                    // round trip holds on the same machine.
                    bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                    bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                    bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                    bu.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(bu.BELEGDATUM), faktoren);

                    // Column 2 is the old account; the skip check and the debtor/creditor decision
                    // below both work on this value.
                    bu.AltKonto = line[2].Replace("\"", "");
                   
                    // Leading zeros are stripped by a round trip through double: "00123" becomes
                    // "123". A non-numeric value keeps its text.
                    if (double.TryParse(bu.AltKonto, out var iSize))
                    {
                        bu.AltKonto = iSize.ToString();
                    }

                    //ausgelassene Konten
                    var skip = false;
                    // Skip lists are matched on the numeric form when the account parses, so
                    // "00123" and "123" hit the same entry.
                    if (double.TryParse(bu.AltKonto, out var itx))
                    {
                        // Text such as "123.5" passes double.TryParse but makes Convert.ToInt64
                        // throw, which ends in the catch and its dialog.
                        skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                    }
                    else
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                    }

                    if (skip)
                        continue;

                    // Ermitteln_Konto returns the mapped account; rejection is reported through
                    // bu.Abgelehnt, not through the return value.
                    bu.KONTO = bu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (bu.Abgelehnt)
                    {
                        // Rejected bookings are collected in the static booking hint list and
                        // produce no entry in ListeBuchung.
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                        continue;
                    }

                    // A booking without a counter account in column 8 is skipped entirely.
                    if (string.IsNullOrEmpty(line[8].Replace("\"", "")))
                        continue;

                    // Quotes in the counter account become spaces here, not empty, unlike most
                    // other columns. The value is later passed to Convert.ToInt64, which accepts
                    // leading and trailing spaces.
                    bu.AltGegenkonto = line[8].Replace("\"", " ");

                    // The marker is stored as read; only the exact text "H" flips the sign a few
                    // lines below.
                    bu.BetragVorzeichen = line[3].Replace("\"", "");
                    bu.BETRAG = Convert.ToDouble(line[9].Replace("\"", ""));
                    // Zero amounts produce no booking.
                    if (bu.BETRAG == 0)
                        continue;

                    // Amounts in the file are unsigned. "H" in column 3 turns them negative, so
                    // 50.00 with H is stored as -50.00. Any other marker keeps the value positive.
                    if (bu.BetragVorzeichen == "H") bu.BETRAG = bu.BETRAG * -1;

                    // As with the counter account, quotes become spaces, so the Dict_Kost1 lookup
                    // only matches keys written the same way.
                    bu.KOST1 = line[10].Replace("\"", " ");
                    // An unknown cost centre keeps its text, quote spaces included; a known one is
                    // replaced by its mapped value.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(bu.KOST1))
                    {
                        bu.KOST1 = kontenrahmen_Alt.Dict_Kost1[bu.KOST1];
                    }

                    // The counter cost centre always equals the booking's own cost centre.
                    bu.GKOST1 = bu.KOST1;

                    // Free field 1 keeps the old counter account text, with quotes turned into
                    // spaces, before KontenblattGegenkonto maps it.
                    bu.BU_FREIESFELD1 = bu.AltGegenkonto;
                    bu.BU_FREIESFELD2 = line[11].Replace("\"", "");
                    // Semicolons in the text become dashes, e.g. "Miete;März" becomes
                    // "Miete-März".
                    bu.BUCHUNGSTEXT = line[12].Replace("\"", "").Replace(";", "-");
                    bu.KOSTMENGE = line[13].Replace("\"", "");

                    // Column 15 is only used when the account maps to 1400 or 1600; it is taken as
                    // is, without mapping.
                    var Kontoersatz = line[15].Replace("\"", "");
                    // This overwrites the booking number taken from column 0 earlier, so the
                    // document number comes from column 16.
                    bu.BELEGNR = line[16].Replace("\"", "");
                    // The currency id is taken as text with no check against known values.
                    bu.WAEHRUNGSID = line[22].Replace("\"", "");

                    // Bookings on 1400 or 1600 are dropped when column 15 is empty. Otherwise the
                    // mapped account is replaced by that column's value, so the personal account
                    // in column 15 takes the place of the collective account.
                    if (bu.KONTO == "1400" && Kontoersatz == "")
                        continue;
                    if (bu.KONTO == "1600" && Kontoersatz == "")
                        continue;

                    // This must run after the empty-check above; swapping the order would set
                    // KONTO to "" and make the later Convert.ToInt64 throw.
                    if (bu.KONTO == "1400")
                        bu.KONTO = Kontoersatz;
                    if (bu.KONTO == "1600")
                        bu.KONTO = Kontoersatz;

                    // Debtor or creditor is decided from the old account times the
                    // personal-account multiplier, not from the mapped KONTO. For example, old
                    // account 1234 with multiplier 10 gives 12340, which is then tested against
                    // the debtor range and, failing that, the creditor range. Anything outside
                    // both ranges is treated as a general ledger account. The single & evaluates
                    // both comparisons; with plain bools the result is the same as &&.
                    if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten >=
                        faktoren.Neu_Skr_Von_Debitoren &
                        Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten <=
                        faktoren.Neu_Skr_Bis_Debitoren)
                        bu.TypKonto = "D";
                    else if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten >=
                             faktoren.Neu_Skr_Von_Kreditoren &
                             Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten <=
                             faktoren.Neu_Skr_Bis_Kreditoren)
                        bu.TypKonto = "K";
                    else
                        bu.TypKonto = "S";

                    //Gegenkonto Kontenblatt mit ggf. Bruttobuchungserstellung
                    bu.KontenblattGegenkonto(Convert.ToInt64(bu.AltGegenkonto), bu.BETRAG, faktoren);

                    // The three checks share one outcome: a booking that touches any carry-forward
                    // account (general ledger, debtor or creditor) gets key 7 and copies its
                    // amount into BetragSaldovortrag. Every other booking gets key 4. GEGENKONTO
                    // must already be set by KontenblattGegenkonto, or the conversion throws.
                    if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                        Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach
                    )
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                             Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb
                    )
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else if (Convert.ToInt64(bu.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                             Convert.ToInt64(bu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred
                    )
                    {
                        bu.BUCHUNGSSL = "7";
                        bu.BetragSaldovortrag = bu.BETRAG;
                    }
                    else
                    {
                        bu.BUCHUNGSSL = "4";
                    }

                    // Bookings reach the list in file order; unlike the master data steps, nothing
                    // is sorted afterwards.
                    thirdPartyProvidersImport.ListeBuchung.Add(bu);
                }
                catch (Exception exception)
                {
                    // A cancel breaks out of the loop; bookings added so far stay in ListeBuchung.
                    if (bu.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    break;
                }
            }
        }
        /// <summary>
        /// Used only in Verrechnungskonto mode. Each general ledger balance row that passes the
        /// filters adds up to three bookings: opening balance, debit total and credit total, in
        /// that order. A zero amount adds no booking.
        /// </summary>
        private void Buchungen_SaldenlisteSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren,
	        Kontenrahmen kontenrahmen_Alt,
			ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Builds bookings from the yearly general ledger balances instead of single bookings.
            // Columns used: 0 client, 1 date (only the year counts), 2 account, 3 credit total, 4
            // debit total, 5 opening balance. Only rows whose client equals the new client number
            // and whose year equals the year of the fiscal year start are used.
            for (var d = 0; d < listeOriginalSaldenlisteSachkonten.Count - 1; d++)
            {
                var sa = new Saldo();
                var bu = new Buchung();
                var uk = new Unterkonto();
                // buKr is never changed, so every booking generated here gets booking area 0.
                var buKr = 0;

                // These three hold the mapped values of the row, since bu is replaced by a new
                // Buchung before each generated entry.
                var ebene7 = string.Empty;
                var konten = string.Empty;
                var ukontoKonto = string.Empty;

                string[] line;

                try
                {
                    using (var input = new StringReader(listeOriginalSaldenlisteSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalSaldenlisteSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }

                try
                {
                    // The client is compared as a number, so "0042" in the file matches client 42.
                    // Non-numeric text throws into the catch.
                    var iMandant = Convert.ToInt64(line[0].Replace("\"", ""));
                    // Column 1 is parsed as a date in the current culture, and only its year
                    // counts: a row matches when it falls in the same calendar year as Wj_Beginn,
                    // whatever its month.
                    var jahr = DateTime.Parse(line[1].Replace("\"", "")).Year.ToString();

                    // Rows of other clients or other years are passed over without a message.
                    if (Convert.ToInt64(iMandant) == faktoren.Mandant_Nummer_Neu)
                        if (jahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
                        {
                            // Column 2 is the old account; the same zero-stripping round trip as
                            // in Buchungen follows.
                            bu.AltKonto = line[2].Replace("\"", "");

                            if (double.TryParse(bu.AltKonto, out var iSize))
                            {
                                bu.AltKonto = iSize.ToString();
                            }

                            //ausgelassene Konten
                            var skip = false;
                            if (double.TryParse(bu.AltKonto, out var itx))
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                            }
                            else
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                            }

                            if (skip)
                                continue;

                            // The general ledger variant of the account lookup is used, with
                            // rejection again reported through bu.Abgelehnt.
                            bu.KONTO = bu.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, uk)
                                .ToString();

                            if (bu.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                continue;
                            }

                            // Mapped values are held here because bu is replaced by a new Buchung
                            // for each generated entry.
                            konten = bu.AltKonto;
                            ebene7 = bu.KONTO;
                            ukontoKonto = bu.UKONTO_KONTO;

                            //Eröffnungsbilanz rausnehmen
                            if (bu.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                                bu.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                                bu.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                continue;

                            // Column 5 holds the signed opening balance, parsed in the current
                            // culture.
                            sa.EbSaldo = Convert.ToDouble(line[5].Replace("\"", ""));
                            // A nonzero opening balance becomes one key-7 booking in fiscal month
                            // 1 against a carry-forward account, with the signed balance kept as
                            // the amount.
                            if (sa.EbSaldo != 0)
                            {
                                // A new Buchung is made for each entry, so the three bookings of
                                // one row are separate objects that share account and subaccount.
                                bu = new Buchung();
                                uk = new Unterkonto();
                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                // Booking area is 0, from buKr, for every generated booking.
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "7";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Sachkonten <=
                                    faktoren.Neu_Skr_Bis_Sachkonten)
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                else if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten >=
                                         faktoren.Neu_Skr_Von_Debitoren &&
                                         Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten <=
                                         faktoren.Neu_Skr_Bis_Debitoren)
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                else
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();


                                // The amount keeps the sign of the opening balance. The counter
                                // account above depends on the old account: if it times
                                // Multiplikator_Sachkonten is at most the ledger upper bound, the
                                // ledger carry-forward account is used; if it times
                                // Multiplikator_Personenkonten lies in the debtor range, the
                                // debtor one; otherwise the creditor one. A non-numeric old
                                // account throws there into the catch.
                                bu.BETRAG = sa.EbSaldo;


                                //Datum
                                bu.WjMonat = 1;
                                // Month 1 of the fiscal year is turned into a date by
                                // BuchungsMonat, so opening balances fall on the first fiscal
                                // month.
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                // The document number is account and month, for example "4400_1".
                                // All entries of one account in one month share it.
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                                // The opening-balance booking is added before the yearly totals of
                                // the same row.
                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }

                            // Column 4 holds the yearly debit total, parsed in the current
                            // culture.
                            sa.JvkzSoll = Convert.ToDouble(line[4].Replace("\"", ""));

                            // The yearly debit total becomes a single key-4 booking against the
                            // clearing account, dated in the month Saldo_LetzterMonat_WjMonat
                            // returns.
                            if (sa.JvkzSoll != 0)
                            {
                                bu = new Buchung();
                                uk = new Unterkonto();

                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "4";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // The debit total is booked with the sign it has in the file.
                                bu.BETRAG = sa.JvkzSoll;


                                // The fresh Buchung's WjMonat goes in as the starting value; the
                                // returned month sets both the date and the document number
                                // suffix.
                                bu.WjMonat = sa.Saldo_LetzterMonat_WjMonat(bu.WjMonat, faktoren);
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }

                            // Column 3 holds the yearly credit total; the debit and credit columns
                            // are in reverse order in the file.
                            sa.JvkZHaben = Convert.ToDouble(line[3].Replace("\"", ""));

                            if (sa.JvkZHaben != 0)
                            {
                                bu = new Buchung();
                                uk = new Unterkonto();
                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "4";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Credit totals arrive positive and are negated, so 200.00 is
                                // booked as -200.00.
                                bu.BETRAG = sa.JvkZHaben * -1;


                                bu.WjMonat = sa.Saldo_LetzterMonat_WjMonat(bu.WjMonat, faktoren);
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                // Both totals of a row share account, month and therefore document
                                // number, so together they make up one document.
                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }
                        }
                }
                catch (Exception exception)
                {
                    // bu may already be one of the generated bookings when the error occurs.
                    // Cancel ends the loop via break.
                    if (bu.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    break;
                }
            }
        }

		/// <summary>
		/// Buchung_SaldenlistenPersonenkonten
		/// </summary>
		private void Buchungen_SaldenlistePersonen(List<string> listeOriginalSaldenlistePersonenkonten, Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Same scheme as the general ledger version, but with the personal-account columns: 3
            // booking area, 4 account type, 5 debit, 6 credit, 7 opening balance.
            for (var d = 0; d < listeOriginalSaldenlistePersonenkonten.Count - 1; d++)
            {
                // Same per-row state as the general ledger version: sa for the parsed amounts,
                // buKr fixed at 0, and fresh bu objects for each generated booking.
                var sa = new Saldo();
                var bu = new Buchung();
                var uk = new Unterkonto();
                var buKr = 0;

                var ebene7 = string.Empty;
                var konten = string.Empty;
                var ukontoKonto = string.Empty;

                string[] line;

                try
                {
                    using (var input = new StringReader(listeOriginalSaldenlistePersonenkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalSaldenlistePersonenkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }

                try
                {
                    // The same numeric client filter as for general ledger balances; rows of other
                    // clients are passed over without a message.
                    var iMandant = Convert.ToInt64(line[0].Replace("\"", ""));
                    var jahr = DateTime.Parse(line[1].Replace("\"", "")).Year.ToString();

                    if (Convert.ToInt64(iMandant) == faktoren.Mandant_Nummer_Neu)
                        if (jahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
                        {
                            // Column 2 is the old personal account. Columns 3 and 4 (booking area
                            // and type) are not used in this booking build.
                            bu.AltKonto = line[2].Replace("\"", "");

                            if (double.TryParse(bu.AltKonto, out var iSize))
                            {
                                bu.AltKonto = iSize.ToString();
                            }

                            //ausgelassene Konten
                            var skip = false;
                            if (double.TryParse(bu.AltKonto, out var itx))
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(bu.AltKonto).ToString());
                            }
                            else
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(bu.AltKonto);
                            }

                            if (skip)
                                continue;

                            // The personal-account variant of the account lookup; rejection is
                            // again reported through bu.Abgelehnt.
                            bu.KONTO = bu.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, uk)
                                .ToString();
                            if (bu.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(bu);
                                continue;
                            }

                            konten = bu.AltKonto;
                            ebene7 = bu.KONTO;
                            ukontoKonto = bu.UKONTO_KONTO;

                            //Eröffnungsbilanz rausnehmen
                            if (bu.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                                bu.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                                bu.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                continue;

                            // Column 7 holds the opening balance in this file, where the ledger
                            // file uses column 5.
                            sa.EbSaldo = Convert.ToDouble(line[7].Replace("\"", ""));
                            if (sa.EbSaldo != 0)
                            {
                                bu = new Buchung();
                                uk = new Unterkonto();
                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "7";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Sachkonten <=
                                    faktoren.Neu_Skr_Bis_Sachkonten)
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                else if (Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten >=
                                         faktoren.Neu_Skr_Von_Debitoren &&
                                         Convert.ToInt64(bu.AltKonto) * faktoren.Multiplikator_Personenkonten <=
                                         faktoren.Neu_Skr_Bis_Debitoren)
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                else
                                    bu.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();


                                // The counter account above follows the same rule as in the ledger
                                // version. A personal account whose old number, times the ledger
                                // multiplier, is at most the ledger upper bound therefore also
                                // gets the ledger carry-forward account.
                                bu.BETRAG = sa.EbSaldo;


                                //Datum
                                bu.WjMonat = 1;
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }

                            // Column 5 holds the yearly debit total for personal accounts.
                            sa.JvkzSoll = Convert.ToDouble(line[5].Replace("\"", ""));

                            if (sa.JvkzSoll != 0)
                            {
                                bu = new Buchung();
                                uk = new Unterkonto();

                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "4";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                bu.BETRAG = sa.JvkzSoll;


                                bu.WjMonat = sa.Saldo_LetzterMonat_WjMonat(bu.WjMonat, faktoren);
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }

                            // Column 6 holds the yearly credit total, which is negated below.
                            sa.JvkZHaben = Convert.ToDouble(line[6].Replace("\"", ""));

                            if (sa.JvkZHaben != 0)
                            {
                                bu = new Buchung();
                                uk = new Unterkonto();
                                bu.MANDANT = faktoren.Mandant_Nummer_Neu;
                                bu.BUCHUNGSKREIS = buKr;
                                bu.BUCHUNGSSL = "4";
                                bu.AltKonto = konten;
                                bu.KONTO = ebene7;
                                bu.UKONTO_KONTO = ukontoKonto;

                                //Gegenkonto
                                bu.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                // Example: a credit total of 150.00 is booked as -150.00 against
                                // the clearing account.
                                bu.BETRAG = sa.JvkZHaben * -1;



                                bu.WjMonat = sa.Saldo_LetzterMonat_WjMonat(bu.WjMonat, faktoren);
                                bu.BUCHUNGSDATUMTAG =
                                    faktoren.BuchungsMonat(Convert.ToInt32(bu.WjMonat)).ToShortDateString();
                                bu.KaldenderJahrMonat = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Month.ToString();
                                bu.KaldenderJahrJahr = DateTime.Parse(bu.BUCHUNGSDATUMTAG).Year.ToString();
                                bu.BELEGDATUM = bu.BUCHUNGSDATUMTAG;
                                bu.BELEGNR = bu.KONTO + "_" + bu.WjMonat.ToString();

                                //verrechnungstext
                                bu.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                                thirdPartyProvidersImport.ListeBuchung.Add(bu);
                            }

                        }
                }
                catch (Exception exception)
                {
                    // A cancel breaks out of the loop; the bookings already added stay in
                    // ListeBuchung.
                    if (bu.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                    break;
                }
            }
        }
        /// <summary>
        /// Fills the general ledger balance list for the fiscal year end, using the same client and
        /// year filter as the booking build.
        /// </summary>
        private void SaldenlisteSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren,
	        Kontenrahmen kontenrahmen_Alt,
			ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the same general ledger file as Buchungen_SaldenlisteSachkonten, but builds
            // Saldo entries with no skip list and no rejection check.
            for (var d = 0; d < listeOriginalSaldenlisteSachkonten.Count - 1; d++)
            {
                // A new Saldo is made for each line; rows of other clients or years are left out
                // of the list.
                var saldo = new Saldo();

                string[] line;

                try
                {
                    using (var input = new StringReader(listeOriginalSaldenlisteSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalSaldenlisteSachkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }

                try
                {
                    // Balances are dated at the fiscal year end, while master data is dated at its
                    // start.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Every entry of this list is a general ledger balance; personal balances get
                    // their type from the file instead.
                    saldo.TypKonto = "S";


                    var iMandant = Convert.ToInt64(line[0].Replace("\"", ""));
                    var jahr = DateTime.Parse(line[1].Replace("\"", "")).Year.ToString();

                    if (Convert.ToInt64(iMandant) == faktoren.Mandant_Nummer_Neu)
                        if (jahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
                        {
                            // The mapped account is not checked for being numeric; non-numeric
                            // text fails at the Convert.ToInt64 below and ends in the catch.
                            saldo.AltKonto = line[2].Replace("\"", "");
                            saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo.AltKonto, faktoren.KrWechselAktiv);

                            // A dotted account is cut to its main part, for example "4400.12"
                            // becomes "4400". Balances are not kept per subaccount.
                            var splitgetrenntKonto = saldo.KONTO.Split('.');
                            if (splitgetrenntKonto.Length > 1) saldo.KONTO = splitgetrenntKonto[0];

                            // Number extension gets the cut main account as a number together with
                            // the old account text.
                            saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto,
                                faktoren);


                            // Columns 5, 4 and 3 are opening balance, debit and credit. Below, a
                            // negative opening balance goes to EbHaben as a positive amount (-80
                            // gives 80); zero or positive goes to EbSoll.
                            saldo.EbSaldo = Convert.ToDouble(line[5].Replace("\"", ""));
                            saldo.JvkzSoll = Convert.ToDouble(line[4].Replace("\"", ""));
                            saldo.JvkZHaben = Convert.ToDouble(line[3].Replace("\"", ""));

                            //Soll und Haben
                            if (saldo.EbSaldo < 0)
                                saldo.EbHaben =  saldo.EbSaldo * -1;
                            else
                                saldo.EbSoll = saldo.EbSaldo;

                            //Monatsvortrag
                            saldo.SaldoLetzterMonat(Convert.ToDouble(line[4].Replace("\"", "")),
                                Convert.ToDouble(line[3].Replace("\"", "")), faktoren);


                            // Worked figures: opening balance 100, debit 500, credit 200 gives
                            // yearly movement 300 and end balance 400, both rounded to cents.
                            saldo.JahrBewegung = Math.Round(
                                saldo.JvkzSoll - saldo.JvkZHaben, 2);
                            saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                            // Only rows of the selected client and year reach the list; the sort
                            // after the loop orders them by KONTO.
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                        }
                }
                catch (Exception exception)
                {
                    // A cancel returns before the sort, so the list stays in file order.
                    if (saldo.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;


                    return;
                }
            }

            //Sortieren
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Personal-account balances for the fiscal year end. Column 4 decides the debtor or
        /// creditor list; anything other than "D" goes to creditors.
        /// </summary>
        private void SaldenlistePersonen(List<string> listeOriginalSaldenlistePersonenkonten, Faktoren faktoren,
	        Kontenrahmen kontenrahmen_Alt,
			ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Reads the same personal-account file as Buchungen_SaldenlistePersonen; here the type
			// and booking area columns are also used.
			for (var d = 0; d < listeOriginalSaldenlistePersonenkonten.Count - 1; d++)
            {
                var saldo = new Saldo();

                string[] line;

                try
                {
                    using (var input = new StringReader(listeOriginalSaldenlistePersonenkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = true
                        };

                        line = parser.ReadFields();
                    }
                }
                catch (Exception e)
                {
                    using (var input = new StringReader(listeOriginalSaldenlistePersonenkonten[d]))
                    {
                        var parser = new TextFieldParser(input)
                        {
                            Delimiters = new[] {";"},
                            TextFieldType = FieldType.Delimited,
                            HasFieldsEnclosedInQuotes = false
                        };

                        line = parser.ReadFields();
                    }
                }

                try
                {
                    // Like the general ledger balances, these are dated at the fiscal year end and
                    // carry the new client number.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;


                    var iMandant = Convert.ToInt64(line[0].Replace("\"", ""));
                    var jahr = DateTime.Parse(line[1].Replace("\"", "")).Year.ToString();

                    if (Convert.ToInt64(iMandant) == faktoren.Mandant_Nummer_Neu)
                        if (jahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
                        {
                            // Column 2 is the old account, mapped with the personal-account
                            // mapping and without a skip list.
                            saldo.AltKonto = line[2].Replace("\"", "");
                            saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);

                            var splitgetrenntKonto = saldo.KONTO.Split('.');
                            // A dotted mapped account is cut to its main part, e.g. "10001.2"
                            // becomes "10001".
                            if (splitgetrenntKonto.Length > 1) saldo.KONTO = splitgetrenntKonto[0];

                            // Number extension takes the cut account as a number; non-numeric text
                            // throws into the catch.
                            saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto,
                                faktoren);


                            // Columns 7, 5 and 6 are opening balance, debit and credit, the same
                            // columns the booking build uses.
                            saldo.EbSaldo = Convert.ToDouble(line[7].Replace("\"", ""));
                            saldo.JvkzSoll = Convert.ToDouble(line[5].Replace("\"", ""));
                            saldo.JvkZHaben = Convert.ToDouble(line[6].Replace("\"", ""));

                            saldo.TypKonto = line[4].Replace("\"", "");
                            // An empty booking area column leaves BuKr at its default; non-numeric
                            // text throws into the catch.
                            if (!string.IsNullOrEmpty(line[3].Replace("\"", "")))
                                saldo.BuKr = Convert.ToInt32(line[3].Replace("\"", ""));


                            // Same arithmetic as the general ledger balances: movement is debit
                            // minus credit, and end is opening plus movement.
                            saldo.JahrBewegung = Math.Round(
                                saldo.JvkzSoll - saldo.JvkZHaben, 2);
                            saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                            //Soll und Haben
                            if (saldo.EbSaldo < 0)
                                saldo.EbHaben = saldo.EbSaldo * -1;
                            else
                                saldo.EbSoll = saldo.EbSaldo;

                            //Monatsvortrag
                            saldo.SaldoLetzterMonat(Convert.ToDouble(line[5].Replace("\"", "")),
                                Convert.ToDouble(line[6].Replace("\"", "")), faktoren);

                            // Only the exact text "D" selects debtors; "d", an empty value or
                            // anything else goes to creditors.
                            if (saldo.TypKonto == "D")
                            {
                                thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            }
                            else
                            {
                                thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            }
                        }
                }
                catch (Exception exception)
                {
                    if (saldo.ErrorResult(exception, d).ToString() == DialogResult.OK.ToString())
                        continue;

                   
                    return;
                }
            }

            //Sortieren

			thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Both lists are re-sorted even when this run added nothing to one of them.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
    }
}
