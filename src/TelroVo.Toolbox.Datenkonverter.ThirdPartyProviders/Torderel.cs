/*
 * Recognizes one third-party accounting export by its file names and reads client master data from
 * its semicolon-separated mandantendaten.csv rows into Mandantenstamm objects. Most members are
 * constant switches that the caller reads to enable or preset import options for this provider.
 * CanConvert decides whether a file list belongs to this export, and EmbeddedProvider with
 * SetControls match a provider name against the short class name. MandantenstammAusWirtschaftsjahr
 * reads one period folder and its account-circle file into static lists on Buchungskreis and
 * counts on faktoren. MandantenAlleEinlesen reads the first row of each client file under a root
 * folder into two lists on the import object. Both readers take fields by fixed column position
 * and report failures through message boxes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public partial class Torderel : IThirdPartyProvider
    {
        #region public bool: Einstellungen prüfen

        /// <summary>
        /// Processing-type label reported for this provider. Every member in this region is a
        /// getter-only constant, so changing a value here changes the preset for every import that
        /// uses this provider.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }

        /// <summary>
        /// Both administration options are switched on for this provider, with no way to change
        /// them from this class.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return true; } }

        /// <summary>
        /// Each chk_ pair gives whether an area checkbox can be changed (Enabled) and its preset
        /// state (Checked). Most areas here are changeable and preselected.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }

        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client area is preselected but locked, so the user cannot deselect it.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        /// <summary>
        /// Open-item lists are unchecked and locked, so this provider does not offer them.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Document processing is reported as on for this provider.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return true; } }

        /// <summary>
        /// Free fields are reported as off for this provider.
        /// </summary>
        public bool FreieFelder { get { return false; } }

        /// <summary>
        /// Standard account skipping is reported as off for this provider.
        /// </summary>
        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// Prefix handling is switched off. Both prefix checkboxes are unchecked and disabled, and
        /// the debtor and creditor prefix values are fixed at 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        #endregion

        //Prüfung des Anbieters
        public string NameDerKlasse
        {
            // NameDerKlasse is the full type name; callers take the part after the last dot, so
            // "...ThirdPartyProviders.Torderel" becomes "Torderel" as the provider key.
            get { return this.ToString(); }
        }

        /// <summary>
        /// Returns true only when the given paths together contain all four export file names.
        /// Matching uses the file name part in lower case, so the folder and letter case do not
        /// matter. For example, a path ending in Index.CSV counts as index.csv. Extra files are
        /// ignored and duplicates change nothing. An empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names are written in lower case because each file name is lowercased before the
            // comparison.
            string MandantenDaten = "mandantendaten.csv";
            string Buchungen = "buchungssatzprotokoll.csv";
            string Sachkonten = "sachkontenstamm.csv";
            string IndexDaten = "index.csv";

            bool isMandantenDaten = false, isBuchungen = false, isSachkonten = false, isIndexDaten = false;

            foreach (string FileName in FremdanbieterInfos)
            {
                // FileInfo is used only to split off the name from the directory part of the path.
                FileInfo fi = new FileInfo(FileName);
                if (fi.Name.ToLower().Equals(MandantenDaten)) isMandantenDaten = true;
                if (fi.Name.ToLower().Equals(Buchungen)) isBuchungen = true;
                if (fi.Name.ToLower().Equals(Sachkonten)) isSachkonten = true;
                if (fi.Name.ToLower().Equals(IndexDaten)) isIndexDaten = true;
            }

            // All four flags must be set; any single missing file makes the export unrecognized.
            return isMandantenDaten && isBuchungen && isSachkonten && isIndexDaten;
        }

        /// <summary>
        /// Returns a one-item list holding the text after the last dot of the full type name. For
        /// example, TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Torderel gives Torderel.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            return new List<string>{
                    this.GetType().ToString().Split('.').Last()
                };
        }

        /// <summary>
        /// Reports whether ProviderName is one of the names from EmbeddedProvider. With a single
        /// entry, this means an exact, case-sensitive match with the short class name. Null or any
        /// other text gives false.
        /// </summary>
        public bool SetControls(String ProviderName)
        {
            bool result = false;

            List<string> goetProviders = EmbeddedProvider();

            foreach (string item in goetProviders)
            {
                // The == comparison is ordinal, so "torderel" in lower case would not match.
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Builds the client list for one period folder. With ErkennungArt "manuell", the Analyse
        /// check decides whether the folder fits this provider; any other value skips the check. A
        /// folder holding more than one index.csv below it is refused. Otherwise each row of every
        /// mandantendaten.csv becomes a Mandantenstamm, and a bereichsuebersicht.csv, if present,
        /// fills the static Buchungskreis lists. Exceptions are shown in message boxes, and
        /// whatever has been read so far is returned.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse Analyse = new Analyse();

            List<Mandantenstamm> Liste = new List<Mandantenstamm>();

            List<string> Bereichsdateien = new List<string>();

            // This first object serves only as a status carrier. Its Result decides which path the
            // method takes, and on refusal it is the single entry returned.
            Mandantenstamm entityMandant = new Mandantenstamm();

            if (ErkennungArt == "manuell")
            {
                // The manual check receives entityMandant, and its Result is read right after, so
                // the check reports back through that object.
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, entityMandant);
            }
            else
            {
                entityMandant.Result = true;
            }

            // On a failed check, one entry with an empty Mandantennummer is returned only when
            // ErrorResult's text is "OK". Otherwise control falls through to the final return, and
            // the caller gets an empty list.
            if (!entityMandant.Result)
            {
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    entityMandant.Mandantennummer = string.Empty;
                    Liste.Add(entityMandant);
                    return Liste;
                }
            }
            else
            {
                List<String> Mandanten = new List<string>();

                // The search covers all subfolders, so an index.csv at any depth below
                // PathZeitraum counts.
                Mandanten = Directory.EnumerateFiles(PathZeitraum, "index.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // Several index.csv files mean several exports below the path. The error helper
                // gets the count and the short provider name. One entry with Result false and an
                // empty Mandantennummer is then returned, and no data files are read.
                if (Mandanten.Count > 1)
                {
                    string resuld = entityMandant.Error_AnzahlJahre_Result(Mandanten.Count, NameDerKlasse.Split('.').Last()).ToString();
                    Mandanten.Clear();
                    entityMandant.Mandantennummer = string.Empty;
                    entityMandant.Result = false;
                    Liste.Add(entityMandant);

                    return Liste;
                }

                ///Mandatendaten---------------------------------------------------------------
                try
                {
                    // Every mandantendaten.csv found at any depth is read, and rows from all of
                    // them go into the same list.
                    foreach (string Files in Directory.EnumerateFiles(PathZeitraum, "mandantendaten.csv", System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo fichierInfo = new FileInfo(Files);

                        // Any path containing ANL is skipped, whether in a folder or the file
                        // name. The check is case-sensitive, so "anl" would not be excluded.
                        if (!fichierInfo.FullName.Contains("ANL"))
                        {
                            string FileName = fichierInfo.Name.ToLower();

                            string datei = fichierInfo.FullName;
                            List<string> inhalt = new List<string>();

                            try
                            {
                                // Every line of the file is treated as a client row and turned
                                // into one list entry.
                                inhalt = File.ReadAllLines(datei, encoding).ToList();

                                for (int i = 0; i <= inhalt.Count - 1; i++)
                                {
                                    string[] ipts;
                                    StringReader reader;

                                    // Each line is first parsed with quote handling. If that
                                    // throws, for example because a stray quote inside a field
                                    // makes ReadFields raise MalformedLineException, the line is
                                    // parsed again with quotes treated as plain characters. This
                                    // is why quotes are stripped from each field afterwards.
                                    try
                                    {
                                        reader = new StringReader(inhalt[i]);

                                        using (TextFieldParser parser = new TextFieldParser(reader))
                                        {
                                            parser.Delimiters = new string[] { ";" };
                                            parser.TextFieldType = FieldType.Delimited;
                                            parser.HasFieldsEnclosedInQuotes = true;

                                            using (parser)
                                            {
                                                ipts = parser.ReadFields();

                                            }

                                        }

                                        // The reader is disposed explicitly because the parser was
                                        // built on it and is not the only owner.
                                        reader.Dispose();
                                        reader = null;
                                    }
                                    catch (Exception)
                                    {
                                        reader = new StringReader(inhalt[i]);

                                        using (TextFieldParser parser = new TextFieldParser(reader))
                                        {
                                            parser.Delimiters = new string[] { ";" };
                                            parser.TextFieldType = FieldType.Delimited;
                                            parser.HasFieldsEnclosedInQuotes = false;

                                            using (parser)
                                            {
                                                ipts = parser.ReadFields();

                                            }
                                        }

                                        reader.Dispose();
                                        reader = null;
                                    }

                                    // A fresh object is made per row, so earlier entries in Liste
                                    // are not overwritten. Columns are read by fixed position (0
                                    // to 28, then 37 and 38). A row with fewer than 39 fields
                                    // throws, which ends this file at the catch below, while rows
                                    // already added stay in the list.
                                    entityMandant = new Mandantenstamm();

                                    entityMandant.Beraternummer = ipts[0].Replace("\"", "");
                                    entityMandant.Mandantennummer = ipts[1].Replace("\"", "");
                                    entityMandant.Jahr = ipts[2].Replace("\"", "");
                                    entityMandant.Kurzbezeichnung = ipts[3].Replace("\"", "");
                                    entityMandant.Name1 = ipts[4].Replace("\"", "");

                                    // An empty short name falls back to the first name line, so
                                    // the short name is only empty when both are empty.
                                    if (string.IsNullOrEmpty(entityMandant.Kurzbezeichnung))
                                        entityMandant.Kurzbezeichnung = entityMandant.Name1;

                                    entityMandant.Name2 = ipts[5].Replace("\"", "");
                                    entityMandant.Name3 = ipts[6].Replace("\"", "");
                                    entityMandant.Name4 = ipts[7].Replace("\"", "");
                                    entityMandant.Gegenstand = ipts[8].Replace("\"", "");
                                    entityMandant.Anrede = ipts[9].Replace("\"", "");
                                    entityMandant.Unternehmensform = ipts[10].Replace("\"", "");
                                    entityMandant.EuLand = ipts[11].Replace("\"", "");
                                    // The VAT ID is built as the country code followed by the
                                    // number column. For example, "DE" and "123456789" give
                                    // "DE123456789".
                                    entityMandant.UstID = entityMandant.EuLand + ipts[12].Replace("\"", "");
                                    entityMandant.Strasse = ipts[13].Replace("\"", "");
                                    entityMandant.Plz = ipts[14].Replace("\"", "");
                                    entityMandant.Ort = ipts[15].Replace("\"", "");
                                    entityMandant.Postfach = ipts[16].Replace("\"", "");
                                    entityMandant.Telefon1 = ipts[17].Replace("\"", "");
                                    entityMandant.Fax = ipts[18].Replace("\"", "");
                                    entityMandant.Mobiltelefon = ipts[19].Replace("\"", "");
                                    entityMandant.Email = ipts[20].Replace("\"", "");
                                    entityMandant.Url = ipts[21].Replace("\"", "");
                                    // Passing the chart number through Int64 drops leading zeros,
                                    // so "04" becomes "4" and matches the comparisons below.
                                    // Non-numeric text throws and ends this file.
                                    entityMandant.SKR = Convert.ToInt64(ipts[22].Replace("\"", "")).ToString();
                                    entityMandant.SkrArt = "angeliefert";

                                    // Two chart numbers are replaced after a notice: 14 becomes 4
                                    // and 99 becomes 49. The notice appears once for each affected
                                    // row.
                                    if (entityMandant.SKR.Equals("14"))
                                    {
                                        MessageBox.Show("Der SKR 14 wird im Standard nicht unterstützt. Der SKR 4 wird gesetzt. Bitte beachten sie folgende Hinweise:" + "\r\n" + "\r\n" +
                                            "1. Der SKR14 inkl. Auswertungen wird von uns nicht unterstützt." + "\r\n" + "\r\n" +
                                            "2. Ein BEML Abschluss wird von uns nicht unterstützt." + "\r\n" + "\r\n" +
                                            "3. Für landwirtschaftliche Buchhaltung und Auswertungen haben wir das Produkt Agrosoft (Hannibal)." + "\r\n" + "\r\n" +
                                            "4. Bitte fertigen Sie bei Abweichungen noch eine Umleitungstabelle an.", "Hinweis",
                                            MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                                        entityMandant.SKR = "4";
                                    }
                                    else if (entityMandant.SKR.Equals("99"))
                                    {
                                        MessageBox.Show("Der SKR 99 wird im Standard nicht unterstützt. Der SKR 49 wird gesetzt. Bitte beachten sie folgende Hinweise:" + "\r\n" + "\r\n" +
                                            "1. Der SKR99 inkl. Auswertungen wird von uns nicht unterstützt." + "\r\n" + "\r\n" +
                                            "2. In den meisten Fällen entspricht dieser dem heutigen SKR 49." + "\r\n" + "\r\n" +
                                            "3. Bitte fertigen Sie bei Abweichungen noch eine Umleitungstabelle an.", "Hinweis",
                                            MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                                        entityMandant.SKR = "49";
                                    }
                                    
                                    entityMandant.VersteuerungsArt = ipts[23].Replace("\"", "");

                                    // Single-letter taxation codes are mapped to words. Any other
                                    // value, including empty, becomes an empty string.
                                    switch (entityMandant.VersteuerungsArt)
                                    {
                                        case "S":
                                            entityMandant.VersteuerungsArt = "soll";
                                            break;

                                        case "I":
                                            entityMandant.VersteuerungsArt = "ist";
                                            break;

                                        case "K":
                                            entityMandant.VersteuerungsArt = "frei";
                                            break;

                                        default:
                                            entityMandant.VersteuerungsArt = string.Empty;
                                            break;
                                    }

                                    entityMandant.VersteuerungsZeitraum = ipts[24].Replace("\"", "");

                                    // The period code is mapped the same way. Here "K" stands for
                                    // the yearly period, while in the taxation code above "K"
                                    // gives "frei".
                                    switch (entityMandant.VersteuerungsZeitraum)
                                    {
                                        case "M":
                                            entityMandant.VersteuerungsZeitraum = "monatlich";
                                            break;

                                        case "Q":
                                            entityMandant.VersteuerungsZeitraum = "quartal";
                                            break;

                                        case "K":
                                            entityMandant.VersteuerungsZeitraum = "jahr";
                                            break;

                                        default:
                                            entityMandant.VersteuerungsZeitraum = string.Empty;
                                            break;
                                    }

                                    // The fiscal-year start is cut by position as dd?mm?yyyy. Day
                                    // is taken from characters 0–1, month from 3–4 and year from
                                    // 6–9, whatever the separators are. A value shorter than 10
                                    // characters throws and ends this file.
                                    entityMandant.WjBeginn = ipts[25].Replace("\"", "");

                                    entityMandant.WjBeginnTag = entityMandant.WjBeginn.Substring(0, 2);
                                    entityMandant.WjBeginnMonat = entityMandant.WjBeginn.Substring(3, 2);
                                    entityMandant.WjBeginnJahr = entityMandant.WjBeginn.Substring(6, 4);

                                    // The fiscal-year end is split by the same fixed positions as
                                    // the start.
                                    entityMandant.WjEnde = ipts[26].Replace("\"", "");

                                    entityMandant.WjEndeTag = entityMandant.WjEnde.Substring(0, 2);
                                    entityMandant.WjEndeMonat = entityMandant.WjEnde.Substring(3, 2);
                                    entityMandant.WjEndeJahr = entityMandant.WjEnde.Substring(6, 4);

                                    entityMandant.Hauswaehrung = ipts[27].Replace("\"", "");
                                    entityMandant.LaengeSachkonten = ipts[28].Replace("\"", "");
                                    // The personal-account length is always one more than the
                                    // general-ledger length. For example, "4" gives "5". A
                                    // non-numeric length throws and ends this file.
                                    entityMandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(entityMandant.LaengeSachkonten) + 1);

                                    // These labels record where each length came from: delivered
                                    // in the file, or derived from the general-ledger length.
                                    entityMandant.Art_Laenge_Sachkonten = "angeliefert";
                                    entityMandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                                    entityMandant.Art_Laenge_Debitoren = "Sachkonten +1";
                                    entityMandant.Art_Laenge_Kreditoren = "Sachkonten +1";

                                    // Columns 29 to 36 are not read; the tax office number and tax
                                    // number come from columns 37 and 38.
                                    entityMandant.FinanzamtNummer = ipts[37].Replace("\"", "");
                                    entityMandant.SteuerNummer = ipts[38].Replace("\"", "");

                                    // The folder holding the client file is kept so later steps
                                    // can find the export's other files next to it.
                                    entityMandant.PathOriginalFibu = fichierInfo.DirectoryName;

                                    // Provider is set to the same short name that SetControls
                                    // compares against.
                                    entityMandant.Provider = NameDerKlasse.Split('.').Last();
                                    entityMandant.Result = true;

                                    Liste.Add(entityMandant);

                                }
                            }
                            catch (Exception ex)
                            {
                                // Any exception while reading or parsing this file ends up here
                                // and shows this access notice, and the loop then continues with
                                // the next client file.
                                MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors in the search itself, such as a missing PathZeitraum, are reported
                    // here, and the account-circle part below still runs.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                //-------------------------------------------------------------------------------
                ///Bereichsdaten---------------------------------------------------------------
                try
                {
                    // The account-circle file is searched at any depth, and all matching paths are
                    // collected first.
                    foreach (string Files in Directory.EnumerateFiles(PathZeitraum, "bereichsuebersicht.csv".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo fichierInfo = new FileInfo(Files);

                        Bereichsdateien.Add(fichierInfo.FullName);
                    }

                    // Only the first path found is read, in enumeration order; any further copies
                    // are ignored.
                    if (Bereichsdateien.Count > 0)
                    {
                        Buchungskreis entityNeueBuchungskreise = new Buchungskreis();

                        // listBuKrAlt and the redirect dictionary are static, so they are shared
                        // by all instances and replaced on each call that finds an account-circle
                        // file.
                        Buchungskreis.listBuKrAlt = new List<Buchungskreis>();

                        Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();


                        List<string> inhalt = new List<string>();

                        inhalt = File.ReadAllLines(Bereichsdateien.FirstOrDefault(), encoding).ToList();

                        foreach (string item in inhalt)
                        {
                            // Each row's object is constructed from the previous row's object, and
                            // then columns 0 and 2 are overwritten.
                            entityNeueBuchungskreise = new Buchungskreis(entityNeueBuchungskreise);

                            // A plain split on semicolons is used here, so the quoted-field
                            // handling of the client file does not apply.
                            string[] ipts = item.Split(';');

                            entityNeueBuchungskreise.NummerAlt = ipts[0].Replace("\"", string.Empty);
                            // Column 0 provides both the number text and its integer. A
                            // non-numeric value, such as a header row, throws. The catch below
                            // then leaves listBuKrAlt with only the rows read before it.
                            entityNeueBuchungskreise.NummerNeu = Convert.ToInt32(ipts[0].Replace("\"", string.Empty));
                            entityNeueBuchungskreise.Name = ipts[2].Replace("\"", string.Empty);

                            // Circle 0 is always named "Standard", whatever name the file gives
                            // it.
                            if (entityNeueBuchungskreise.NummerNeu == 0)
                            {
                                entityNeueBuchungskreise.Name = "Standard";
                            }

                            Buchungskreis.listBuKrAlt.Add(entityNeueBuchungskreise);
                        }

                        // Without a processing type set in faktoren, only listBuKrAlt is filled,
                        // and the counts in faktoren are left unchanged.
                        if (faktoren.Buchungskreise_Aufbereitung_Art != null)
                        {
                            // Both the new list and the redirect dictionary start empty for the
                            // chosen processing type.
                            Buchungskreis.listBuKrNeu = new List<Buchungskreis>();

                            Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();

                            switch (faktoren.Buchungskreise_Aufbereitung_Art)
                            {
                                // This case fills only the redirect dictionary, keyed by the
                                // number text. Circle 1 is mapped to NummerNeu - 1, so both "0"
                                // and "1" lead to 0, while for example "3" leads to 3. Negative
                                // numbers are not added. For a repeated key, the first row wins.
                                // listBuKrNeu stays empty in this case.
                                case "addison":
                                    if (Buchungskreis.listBuKrAlt.Count > 0)
                                    {
                                        foreach (Buchungskreis item in Buchungskreis.listBuKrAlt.ToList())
                                        {
                                            entityNeueBuchungskreise = new Buchungskreis();

                                            entityNeueBuchungskreise.NummerAlt = item.NummerAlt;

                                            if (Convert.ToInt32(item.NummerAlt) == 0)
                                            {
                                                if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt))
                                                {
                                                    Buchungskreis.Dict_Buchungskreise_Umleitung.Add(item.NummerAlt, item.NummerNeu);
                                                }
                                            }
                                            else
                                                if (Convert.ToInt32(item.NummerAlt) == 1)
                                                {
                                                    if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt))
                                                    {
                                                        Buchungskreis.Dict_Buchungskreise_Umleitung.Add(item.NummerAlt, item.NummerNeu - 1);
                                                    }
                                                }
                                                else if (Convert.ToInt32(item.NummerAlt) > 1)
                                                {
                                                    if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt))
                                                    {
                                                        Buchungskreis.Dict_Buchungskreise_Umleitung.Add(item.NummerAlt, item.NummerNeu);
                                                    }
                                                }
                                        }
                                    }

                                    break;

                                // This case copies each circle with a number of 0 or more into
                                // listBuKrNeu, keeping its number and name. The dictionary is not
                                // filled in this branch, so the ContainsKey checks find nothing,
                                // and every such row is added, including repeats.
                                case "torderel":
                                    if (Buchungskreis.listBuKrAlt.Count > 0)
                                    {
                                        foreach (Buchungskreis item in Buchungskreis.listBuKrAlt.ToList())
                                        {
                                            entityNeueBuchungskreise = new Buchungskreis();

                                            entityNeueBuchungskreise.NummerAlt = item.NummerAlt;
                                            entityNeueBuchungskreise.NummerNeu = item.NummerNeu;
                                            entityNeueBuchungskreise.Name = item.Name;


                                            if (Convert.ToInt32(item.NummerAlt) == 0)
                                            {
                                                if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt))
                                                {
                                                    Buchungskreis.listBuKrNeu.Add(entityNeueBuchungskreise);
                                                }
                                            }
                                            else if (Convert.ToInt32(item.NummerAlt) > 0)
                                            {
                                                if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt))
                                                {
                                                    Buchungskreis.listBuKrNeu.Add(entityNeueBuchungskreise);
                                                }
                                            }
                                        }
                                    }

                                    break;
                            }

                            // Counts are written to faktoren only for non-empty lists. An empty
                            // list leaves the previous value in faktoren untouched.
                            if ((Buchungskreis.listBuKrNeu != null) && (Buchungskreis.listBuKrNeu.Count > 0))
                            {
                                faktoren.Anzahl_Buchungskreise_Neu = Buchungskreis.listBuKrNeu.Count;
                            }

                            if ((Buchungskreis.listBuKrAlt != null) && (Buchungskreis.listBuKrAlt.Count > 0))
                            {
                                faktoren.Anzahl_Buchungskreise_Alt = Buchungskreis.listBuKrAlt.Count;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure reading or mapping the account-circle file is shown here. The
                    // client list built above is still returned.
                    MessageBox.Show(ex.Message, "Hinweis Buchungskreise", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }

            // On success, the list holds one entry per client row. It can also be empty, for
            // example when no mandantendaten.csv was found or every file failed.
            return Liste;
        }

        /// <summary>
        /// Collects every client file under pathImportMandanten and reads only the first line of
        /// each. That line is mapped like in MandantenstammAusWirtschaftsjahr, but chart numbers
        /// are replaced without a notice. The target chart number is then looked up. The
        /// Mandantenstamm and a matching ArchivDVD are added to the two lists on
        /// thirdPartyProvidersImport in the same step, so both lists grow together.
        /// </summary>
        public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten)
        {
            StringReader reader;

            FileInfo fichierInfo;

            //Suchen der Mandantendaten auf dem Pfad
            List<string> Mandanten = new List<string>();
            List<string> inhalt = new List<string>();

            // The search is outside any try, so a missing or unreadable root folder throws out of
            // the method.
            Mandanten = Directory.EnumerateFiles(pathImportMandanten, "mandantendaten.csv", System.IO.SearchOption.AllDirectories).ToList();

            for (int i = 0; i < Mandanten.Count; i++)
            {
                Mandantenstamm entityMandant = new Mandantenstamm();

                fichierInfo = new FileInfo(Mandanten[i]);

                // Paths containing ANL are skipped here as well, with the same case-sensitive
                // check.
                if (!fichierInfo.FullName.Contains("ANL"))
                {
                    // An unreadable or empty file shows an error and is skipped; the loop
                    // continues with the next file.
                    try
                    {
                        inhalt = File.ReadAllLines(Mandanten[i], encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }

                    // An empty file has no row to read, so it is reported and skipped.
                    if (inhalt.Count == 0)
                    {
                        MessageBox.Show("Die Datei " + fichierInfo.FullName + " ist leer.", "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        continue;
                    }

                    string[] ipts;

                    // The same quote fallback is used as above. If the second parse also throws,
                    // the exception leaves the method and no later files are read.
                    try
                    {
                        reader = new StringReader(inhalt[0]);

                        using (TextFieldParser parser = new TextFieldParser(reader))
                        {
                            parser.Delimiters = new string[] { ";" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = true;

                            using (parser)
                            {
                                ipts = parser.ReadFields();

                            }
                        }

                        reader.Dispose();
                        reader = null;
                    }
                    catch (Exception ex)
                    {
                        reader = new StringReader(inhalt[0]);

                        using (TextFieldParser parser = new TextFieldParser(reader))
                        {
                            parser.Delimiters = new string[] { ";" };
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes = false;

                            using (parser)
                            {
                                ipts = parser.ReadFields();

                            }
                        }

                        reader.Dispose();
                        reader = null;
                    }

                    // Any failure in the mapping below, such as a short row, a non-numeric number
                    // or a fiscal-year date under 10 characters, is caught at the end. Nothing
                    // from that file is added.
                    try
                    {
                        entityMandant.Beraternummer = ipts[0].Replace("\"", "");
                        entityMandant.Mandantennummer = ipts[1].Replace("\"", "");
                        entityMandant.Jahr = ipts[2].Replace("\"", "");
                        entityMandant.Kurzbezeichnung = ipts[3].Replace("\"", "");
                        entityMandant.Name1 = ipts[4].Replace("\"", "");

                        if (string.IsNullOrEmpty(entityMandant.Kurzbezeichnung))
                            entityMandant.Kurzbezeichnung = entityMandant.Name1;

                        entityMandant.Name2 = ipts[5].Replace("\"", "");
                        entityMandant.Name3 = ipts[6].Replace("\"", "");
                        entityMandant.Name4 = ipts[7].Replace("\"", "");
                        entityMandant.Gegenstand = ipts[8].Replace("\"", "");
                        entityMandant.Anrede = ipts[9].Replace("\"", "");
                        entityMandant.Unternehmensform = ipts[10].Replace("\"", "");
                        entityMandant.EuLand = ipts[11].Replace("\"", "");
                        entityMandant.UstID = entityMandant.EuLand + ipts[12].Replace("\"", "");
                        entityMandant.Strasse = ipts[13].Replace("\"", "");
                        entityMandant.Plz = ipts[14].Replace("\"", "");
                        entityMandant.Ort = ipts[15].Replace("\"", "");
                        entityMandant.Postfach = ipts[16].Replace("\"", "");
                        entityMandant.Telefon1 = ipts[17].Replace("\"", "");
                        entityMandant.Fax = ipts[18].Replace("\"", "");
                        entityMandant.Mobiltelefon = ipts[19].Replace("\"", "");
                        entityMandant.Email = ipts[20].Replace("\"", "");
                        entityMandant.Url = ipts[21].Replace("\"", "");
                        // Leading zeros are dropped here too, so "014" is also caught by the
                        // replacement below.
                        entityMandant.SKR = Convert.ToInt64(ipts[22].Replace("\"", "")).ToString();
                        entityMandant.SkrArt = "angeliefert";

                        // Chart 14 becomes 4 and 99 becomes 49 without a message in this bulk
                        // read.
                        if (entityMandant.SKR.Equals("14"))
                        {
                            entityMandant.SKR = "4";
                        }
                        else if (entityMandant.SKR.Equals("99"))
                        {
                            entityMandant.SKR = "49";
                        }

                        entityMandant.VersteuerungsArt = ipts[23].Replace("\"", "");

                        switch (entityMandant.VersteuerungsArt)
                        {
                            case "S":
                                entityMandant.VersteuerungsArt = "soll";
                                break;

                            case "I":
                                entityMandant.VersteuerungsArt = "ist";
                                break;

                            case "K":
                                entityMandant.VersteuerungsArt = "frei";
                                break;

                            default:
                                entityMandant.VersteuerungsArt = string.Empty;
                                break;
                        }

                        entityMandant.VersteuerungsZeitraum = ipts[24].Replace("\"", "");

                        switch (entityMandant.VersteuerungsZeitraum)
                        {
                            case "M":
                                entityMandant.VersteuerungsZeitraum = "monatlich";
                                break;

                            case "Q":
                                entityMandant.VersteuerungsZeitraum = "quartal";
                                break;

                            case "K":
                                entityMandant.VersteuerungsZeitraum = "jahr";
                                break;

                            default:
                                entityMandant.VersteuerungsZeitraum = string.Empty;
                                break;
                        }

                        entityMandant.WjBeginn = ipts[25].Replace("\"", "");

                        entityMandant.WjBeginnTag = entityMandant.WjBeginn.Substring(0, 2);
                        entityMandant.WjBeginnMonat = entityMandant.WjBeginn.Substring(3, 2);
                        entityMandant.WjBeginnJahr = entityMandant.WjBeginn.Substring(6, 4);

                        entityMandant.WjEnde = ipts[26].Replace("\"", "");

                        entityMandant.WjEndeTag = entityMandant.WjEnde.Substring(0, 2);
                        entityMandant.WjEndeMonat = entityMandant.WjEnde.Substring(3, 2);
                        entityMandant.WjEndeJahr = entityMandant.WjEnde.Substring(6, 4);

                        entityMandant.Hauswaehrung = ipts[27].Replace("\"", "");
                        entityMandant.LaengeSachkonten = ipts[28].Replace("\"", "");
                        entityMandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(entityMandant.LaengeSachkonten) + 1);

                        entityMandant.Art_Laenge_Sachkonten = "angeliefert";
                        entityMandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                        entityMandant.Art_Laenge_Debitoren = "Sachkonten +1";
                        entityMandant.Art_Laenge_Kreditoren = "Sachkonten +1";

                        entityMandant.FinanzamtNummer = ipts[37].Replace("\"", "");
                        entityMandant.SteuerNummer = ipts[38].Replace("\"", "");

                        entityMandant.PathOriginalFibu = fichierInfo.DirectoryName;

                        entityMandant.Provider = NameDerKlasse.Split('.').Last();
                        entityMandant.Result = true;

                        // kontenrahmenNeu stays empty unless the lookup below runs.
                        string kontenrahmenNeu = string.Empty;

                        if ((entityMandant.SKR != null) && !string.IsNullOrEmpty(entityMandant.LaengeSachkonten))
                        {
                            // Kontenrahmen converts the source chart number and general-ledger
                            // length into the target chart number, with 0 passed as the second
                            // argument. The result is stored as text in the archive entry.
                            int buchungsplan_Nr = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(entityMandant.SKR), Convert.ToInt32(entityMandant.LaengeSachkonten));
                            kontenrahmenNeu = buchungsplan_Nr.ToString();

                            // The archive entry pairs old and new values. Here the new client
                            // number, chart base and account lengths equal the old ones, and the
                            // redirect path starts empty.
                            ArchivDVD entityArchiv = new ArchivDVD();

                            // Advisor and client numbers must be numeric. Otherwise the conversion
                            // throws, and the catch below skips this file before either list is
                            // changed.
                            entityArchiv.Berater = Convert.ToInt64(entityMandant.Beraternummer);
                            entityArchiv.Mandant_Nr_Alt = Convert.ToInt64(entityMandant.Mandantennummer);
                            entityArchiv.Mandant_Nr_Neu = Convert.ToInt64(entityMandant.Mandantennummer);
                            entityArchiv.Name1 = entityMandant.Name1;
                            entityArchiv.Skr_Alt = Convert.ToInt32(entityMandant.SKR);
                            entityArchiv.Laenge_Sachkonten_Alt = Convert.ToInt32(entityMandant.LaengeSachkonten);
                            // The personal-account length is again the general-ledger length plus
                            // one, matching LaengePersonenkonten.
                            entityArchiv.Laenge_Personenkonten_Alt = Convert.ToInt32(entityMandant.LaengeSachkonten) + 1;
                            entityArchiv.Jahr = entityMandant.Jahr;
                            entityArchiv.Skr_Neu_Basis = Convert.ToInt32(entityMandant.SKR);
                            entityArchiv.Skr_Neu_Addison = kontenrahmenNeu;
                            entityArchiv.Laenge_Sachkonten_Neu = Convert.ToInt32(entityMandant.LaengeSachkonten);
                            entityArchiv.Laenge_Personenkonten_Neu = Convert.ToInt32(entityMandant.LaengeSachkonten) + 1;
                            entityArchiv.Path_Umleitung = string.Empty;
                            entityArchiv.Provider = NameDerKlasse.Split('.').Last();

                            // Both entries are added one after the other, so the two lists gain
                            // one entry each for every accepted file.
                            thirdPartyProvidersImport.ListeMandantenAlle.Add(entityMandant);
                            thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(entityArchiv);
                        }
                        else
                        {
                            MessageBox.Show("Das Jahr " + entityMandant.Jahr + " bei Mandant " + entityMandant.Mandantennummer
                                + " hat Fehler in den GDPdU Daten bei der Ermittlung des Kontenplans und wird nicht in die Liste aufgenommen! ",
                                "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        }

                    }
                    catch (Exception ex)
                    {
                        // Mapping errors are shown with the exception text, and the loop goes on
                        // with the next file.
                        MessageBox.Show(ex.Message, "Analyse alle Mandanten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
        }
    }
}
