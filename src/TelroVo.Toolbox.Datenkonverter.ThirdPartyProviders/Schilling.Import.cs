/*
 * Implements the import side of one third-party provider. CanConvert and SetControls decide
 * whether this provider applies: the first checks the export's file names, the second checks a
 * provider name. MandantenstammAusWirtschaftsjahr builds a single client record from the
 * DataSupplier entries in index.xml. DatenEinlesen finds the export files under
 * faktoren.Path_Import and calls the readers in a fixed order: master data first, then bookings or
 * balance-list bookings, then balance lists, then open items. The Debitoren and Kreditoren readers
 * cut each line into fixed-width fields and fill the lists on the passed
 * ThirdPartyProvidersImport, the static
 * ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten and the class's
 * dictKontenbeschriftungen, reading with the class's encoding.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    partial class Schilling : IThirdPartyProvider
    {
        #region 1 Platzhalter
        /// <summary>
        /// Constant preparation mode this provider reports to the caller; it never varies.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "Verrechnungskonto";
            }
        }
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Fixed capability and checkbox settings for this provider. Only Automatically and
        /// Buchungskreisverwaltung can be set; every other value here is constant.
        /// </summary>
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
        public bool chk_OpListen_Enabled => true;
        public bool chk_OpListen_Checked => true;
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
        /// <summary>
        /// Prefix values are zero, matching the disabled prefix options above.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// Whatever ToString returns for this instance. The methods below use only the part after
        /// the last dot as the provider name.
        /// </summary>
        public string NameDerKlasse => ToString();
        #endregion

        /// <summary>
        /// Returns true only if the given paths, taken together, contain all three marker names.
        /// The test is a case-insensitive substring test on each file name. Example: "BUBEW.txt",
        /// "SachStamm.txt" and "Index.xml" give true; an empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string key_bubew = "bubew"; string key_sachstamm = "sachstamm";  //Die zu untersuchenden Dateien
            string key_xml = "index.xml"; //Die zu untersuchenden Dateien
            bool bubew = false; bool sachstamm = false;
            bool indexxml = false;
            // Each path may set several flags, and a name only has to contain a key. For example,
            // "index.xml.old" still counts as index.xml.
            foreach (var sRow in FremdanbieterInfos)
            {
                var fi = new FileInfo(sRow);
                if (fi.Name.ToLower().Contains(key_bubew)) { bubew = true; }
                if (fi.Name.ToLower().Contains(key_sachstamm)) { sachstamm = true; }
                if (fi.Name.ToLower().Contains(key_xml)) { indexxml = true; }
            }

            // All three markers are required; a booking file alone is not enough.
            return bubew && sachstamm && indexxml;
        }

        /// <summary>
        /// The single provider name that SetControls accepts.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>
            {
                "AS400-Schilling"
            };
        }

        /// <summary>
        /// Kann die Klasse mit dem vorhandenen Fremdsystem etwas anfangen?
        /// </summary>
        /// <param name="ProviderName">Name des Fremdanbieter</param>
        public bool SetControls(string ProviderName)
        {
            // Compares the name exactly and case-sensitively against each entry of
            // EmbeddedProvider, stopping at the first match.
            bool key = false;

            foreach (var Row in EmbeddedProvider())
            {
                if (Row == ProviderName) { key = true; break; }
            }
            return key;

        }
        /// <summary>
        /// Every path through this method returns a list holding exactly one Mandantenstamm. That
        /// object is shared by all steps below, so later steps overwrite fields set by earlier
        /// ones.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> list = new List<Mandantenstamm>();

            FileInfo fiZeitraum;

            Mandantenstamm neuerMandant = new Mandantenstamm();

            // Only manual detection runs the provider check; any other value of ErkennungArt
            // treats the folder as valid.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, neuerMandant);
            }
            else { neuerMandant.Result = true; }

            // When the check failed and ErrorResult answers "OK", the client number is cleared and
            // the record is returned at once. With any other answer, execution skips the else
            // branch and the record is returned unchanged at the end.
            if (!neuerMandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    neuerMandant.Mandantennummer = string.Empty;
                    list.Add(neuerMandant);
                    return list;
                }
            }
            else
            {
                //Befinden sich mehr als 1 Jahre im Hauptasrbeitsverzeichnis? 
                List<string> ListJahre = new List<string>();
                // Counts booking files in every subfolder. More than one means more than one year
                // is present in the working folder, and that is rejected.
                ListJahre = Directory.EnumerateFiles(PathZeitraum, "*bubew*".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (ListJahre.Count > 1)
                {
                    // The error is reported with the file count and the last dot-separated part of
                    // NameDerKlasse. The record is then returned with an empty number and Result
                    // set to false. Zero booking files do not stop processing.
                    neuerMandant.Error_AnzahlJahre_Result(ListJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ListJahre.Clear();
                    neuerMandant.Mandantennummer = string.Empty;
                    neuerMandant.Result = false;
                    list.Add(neuerMandant);
                    return list;
                }

                //Alle Datensätze
                try
                {
                    // Every index.xml in any subfolder is processed into the same neuerMandant, so
                    // the last one that parses successfully decides the client data.
                    foreach (string sRow in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        fiZeitraum = new FileInfo(sRow);
                        string sExt2 = fiZeitraum.Directory.Name;
                        //#####################################################################################################START XML

                        //------------------------------------------------------Mandantennamen aus der XML
                        List<string> xmlList = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        doc.Load(fiZeitraum.FullName);
                        // Collects all DataSupplier elements anywhere below the root, not just
                        // direct children.
                        XmlNodeList list_1 = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < list_1.Count; i++)
                        {
                            // Removing every "/" turns closing tags such as "</Name>" into
                            // "<Name>". This lets a single Split on the opening tag names cut out
                            // the text between the tags. Slashes inside the text are lost as well.
                            xmlList.Add(list_1[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < xmlList.Count; i++)
                        {
                            try
                            {
                                string[] slist = { "<Name>", "<Location>", "<Comment>" };
                                // Example: "<Name>00042 Muster GmbH</Name><Location>12345
                                // Stadt</Location>" becomes ["", "00042 Muster GmbH", "", "12345
                                // Stadt", ""]. So s2[1] is the name text, s2[2] is whatever lies
                                // between the two elements, and s2[3] is the location text.
                                string[] s2 = ((xmlList[i])).Split(slist, StringSplitOptions.None);

                                string[] mList = s2[1].Split(' ');

                                // The first word of the name text must be an integer. In the
                                // example, "00042" becomes "42". Anything else throws, and the
                                // throw is caught for this supplier.
                                neuerMandant.Mandantennummer = Convert.ToString(Convert.ToInt64(mList[0]));
                                // InnerXml keeps XML escaping, so an ampersand arrives as "&amp;"
                                // and is written as "und".
                                neuerMandant.Name1 = s2[1].Replace("&amp;", "und") + s2[2];
                                neuerMandant.Kurzbezeichnung = neuerMandant.Name1;

                                // The location is split at spaces: the first word becomes the
                                // postal code and only the second word becomes the town. "12345
                                // Bad Stadt" yields Ort "Bad".
                                string[] vList = s2[3].Split(' ');
                                neuerMandant.Plz = vList[0];
                                neuerMandant.Ort = vList[1];
                                neuerMandant.PathOriginalFibu = fiZeitraum.DirectoryName;

                                // Errors for one supplier are swallowed. Fields already assigned
                                // before the error stay on the record, and the loop moves on to
                                // the next supplier.
                                neuerMandant.Provider = NameDerKlasse.Split('.').Last();
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }


                }
                catch (Exception ex)
                {
                    // A failure to enumerate or load an XML file is only shown to the user. The
                    // record built so far is still returned.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                //Mandantenstamm Ggespeichert?
                List<string> MandStamm = new List<string>();

                // If a previously saved client master file exists anywhere below the folder, its
                // list of paths is handed to MandantenstammGespeichert together with the record.
                MandStamm = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                if (MandStamm.Count > 0)
                {
                    neuerMandant.MandantenstammGespeichert(neuerMandant, MandStamm);
                }

            }

            // The normal exit: the single record, whether or not any XML data was applied to it.
            list.Add(neuerMandant);
            return list;
        }

        #region Daten_einlesen
        /// <summary>
        /// Import entry point. It first maps each wanted file type to one path and then runs the
        /// readers in a fixed order: Debitoren and Kreditoren fill dictKontenbeschriftungen before
        /// any booking or balance reader is called.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fiZeitraum; string path_debistamm = string.Empty; string path_kredstamm = string.Empty;
            string path_sachkonten = string.Empty; string path_buchungen = string.Empty; string path_sachsusa = string.Empty;
            string path_debisusa = string.Empty; string path_kredsusa = string.Empty; string path_debiop = string.Empty; string path_kredop = string.Empty;


            // Scans every file below the import folder. When several files match the same key, the
            // one enumerated last is kept.
            foreach (string sRow in Directory.EnumerateFiles(faktoren.Path_Import, "*.*", System.IO.SearchOption.AllDirectories))
            {
                fiZeitraum = new FileInfo(sRow);
                string sExt = fiZeitraum.Name.ToLower();

                // Keys are tested in this order, and the first key the lowercase name contains
                // decides the type. If that type's checkbox in faktoren is off, the file is
                // ignored and not tested against the remaining keys. All three balance-list keys
                // depend on Chk_Saldenlisten.
                if (sExt.Contains("sachstamm")) { if (faktoren.Chk_Sachkonten) { path_sachkonten = fiZeitraum.FullName; } }
                else if (sExt.Contains("debistamm")) { if (faktoren.Chk_Debitoren) { path_debistamm = fiZeitraum.FullName; } }
                else if (sExt.Contains("kredstamm")) { if (faktoren.Chk_Kreditoren) { path_kredstamm = fiZeitraum.FullName; } }
                else if (sExt.Contains("bubew")) { if (faktoren.Chk_Buchungen) { path_buchungen = fiZeitraum.FullName; } }
                else if (sExt.Contains("sachsusa")) { if (faktoren.Chk_Saldenlisten) { path_sachsusa = fiZeitraum.FullName; } }
                else if (sExt.Contains("debisusa")) { if (faktoren.Chk_Saldenlisten) { path_debisusa = fiZeitraum.FullName; } }
                else if (sExt.Contains("kredsusa")) { if (faktoren.Chk_Saldenlisten) { path_kredsusa = fiZeitraum.FullName; } }
                else if (sExt.Contains("debiop")) { if (faktoren.Chk_OpListen) { path_debiop = fiZeitraum.FullName; } }
                else if (sExt.Contains("kredop")) { if (faktoren.Chk_OpListen) { path_kredop = fiZeitraum.FullName; } }
            }

            // An empty path means the file was absent or its checkbox was off; the matching reader
            // is then skipped.
            if (!string.IsNullOrEmpty(path_debistamm))
            {
                Debitoren(path_debistamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kredstamm))
            {
                Kreditoren(path_kredstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_sachkonten))
            {
                Sachkonten(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Mode 0 imports bookings from the booking file. Mode 1 builds bookings from the three
            // balance lists. Any other value imports no bookings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_buchungen))
                {
                    Buchungen(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // The balance-list paths are only set when Chk_Saldenlisten is on, so mode 1 with
                // that box off produces no bookings.
                if (!string.IsNullOrEmpty(path_debisusa))
                {
                    Buchungen_SaldenlisteDebitoren(path_debisusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_kredsusa))
                {
                    Buchungen_SaldenlisteKreditoren(path_kredsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(path_sachsusa))
                {
                    Buchungen_SaldenlisteSachkonten(path_sachsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The balance-list readers run in every mode. In mode 1 the same files are therefore
            // read a second time.
            if (!string.IsNullOrEmpty(path_debisusa))
            {
                SaldenlisteDebitoren(path_debisusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kredsusa))
            {
                SaldenlisteKreditoren(path_kredsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Only a missing account balance list produces a message. Missing debtor or creditor
            // balance lists are skipped silently. The message also appears when Chk_Saldenlisten
            // is off, because the path then stays empty.
            if (!string.IsNullOrEmpty(path_sachsusa))
            {
                SaldenlisteSachkonten(path_sachsusa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // Open-item lists are read last, after the message above, if their paths are set.
            if (!string.IsNullOrEmpty(path_debiop))
            {
                OffenePostenDebitoren(path_debiop, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_kredop))
            {
                OffenePostenKreditoren(path_kredop, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads debtor master records. Each line holds one fixed-width record, whose fields are
        /// cut out by character position. Valid records go to ListeStammDebitoren; rejected ones go
        /// to the static hint list.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            long iStart = 0;
            // The loop ends at end of file and also at the first empty line, so lines after a
            // blank line are never read.
            using (StreamReader objReader = new StreamReader(path, encoding))
            {
                string sLine = objReader.ReadLine();
                while (!string.IsNullOrEmpty(sLine))
                {
                    Personenkonto personenkonto = new Personenkonto();
                    string[] zlist;
                    // Each line is tab-split with quote handling first. If that throws, for
                    // instance on an unbalanced quote, the line is split again with quotes treated
                    // as plain characters.
                    try
                    {
                        sr = new StringReader(sLine);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        zlist = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    }
                    catch (Exception)
                    {
                        sr = new StringReader(sLine);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        zlist = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    }

                    // Only the first tab field is used. Quotes are removed from it before every
                    // Substring, so all offsets below refer to the quote-free text.
                    try
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // A line shorter than eight characters throws here and goes to the catch
                        // below.
                        personenkonto.AltKonto = (zlist[0]).Replace("\"", "").Substring(0, 8).TrimEnd();
                        // A numeric old account loses its leading zeros, for example "00012345"
                        // becomes "12345", before it is converted.
                        if (double.TryParse(personenkonto.AltKonto, out double result1))
                        {
                            personenkonto.AltKonto = result1.ToString();
                        }
                        // The converted account must be numeric. If it is not and account-frame
                        // change is off, the record is marked rejected, added to the hint list and
                        // skipped. If account-frame change is on, the record is skipped without a
                        // hint.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out double result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                sLine = objReader.ReadLine();
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    sLine = objReader.ReadLine();
                                    continue;
                                }
                            }
                        }

                        //Debitorenkontenermittlung----------------------------------------------------------------------------------------------
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // A multiplier above 1 scales the account. Example: 12345 with
                            // multiplier 10 gives 123450.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // The account must lie within the new debtor range from faktoren. A value
                        // that double accepts but Int64 does not, such as one with a decimal
                        // separator, throws and lands in the catch.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // OK on the range error dialog records the account as a hint and skips
                            // it. Any other answer ends the whole debtor import, and the sort at
                            // the end is then not performed.
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                sLine = objReader.ReadLine();
                                continue;
                            }
                            else { return; }
                        }

                        // The fixed field positions require a record of at least 573 quote-free
                        // characters. A shorter line throws and is handled by the catch below.
                        personenkonto.KURZBEZ = (zlist[0]).Replace("\"", "").Substring(9, 32).TrimEnd();
                        personenkonto.BEZEICHNUNG = (zlist[0]).Replace("\"", "").Substring(142, 39).TrimEnd();
                        personenkonto.BEZEICHNUNG2 = (zlist[0]).Replace("\"", "").Substring(182, 39).TrimEnd();
                        personenkonto.BEZEICHNUNG3 = (zlist[0]).Replace("\"", "").Substring(222, 39).TrimEnd();
                        // The two-character country field is trimmed and all digits are removed.
                        personenkonto.LAND = (zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd();
                        personenkonto.LAND = personenkonto.LAND.Replace("0", "").Replace("1", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("2", "").Replace("3", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("4", "").Replace("5", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("6", "").Replace("7", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("8", "").Replace("9", "");
                        // The replacement and the ISO code depend on the raw trimmed field being
                        // two characters long. "DE" gives LAND "D" and LandIsoCode "DE". "AT"
                        // stays "AT". A single "D" keeps LAND "D" and sets no ISO code. "49"
                        // leaves both empty.
                        if ((zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd().Length == 2)
                        {
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                            personenkonto.LandIsoCode = (zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd();
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("0", "").Replace("1", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("2", "").Replace("3", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("4", "").Replace("5", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("6", "").Replace("7", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("8", "").Replace("9", "");
                        }

                        personenkonto.STRASSE = (zlist[0]).Replace("\"", "").Substring(262, 39).TrimEnd();
                        personenkonto.PLZ = (zlist[0]).Replace("\"", "").Substring(305, 5).TrimEnd();
                        personenkonto.ORT = (zlist[0]).Replace("\"", "").Substring(311, 33).TrimEnd();
                        personenkonto.KUNDENNUMMER = (zlist[0]).Replace("\"", "").Substring(345, 24).TrimEnd();
                        personenkonto.STEUERNUMMER = (zlist[0]).Replace("\"", "").Substring(370, 19).TrimEnd();
                        personenkonto.USTID = (zlist[0]).Replace("\"", "").Substring(390, 14).TrimEnd();
                        personenkonto.BANKKONTO1 = (zlist[0]).Replace("\"", "").Substring(494, 34).TrimEnd();
                        personenkonto.IBAN1 = (zlist[0]).Replace("\"", "").Substring(529, 33).TrimEnd();
                        personenkonto.SWIFT1 = (zlist[0]).Replace("\"", "").Substring(563, 10).TrimEnd();
                        personenkonto.TypKonto = "D";
                        // The account is added only after every field was read, so a throw above
                        // never leaves a half-filled entry in the list.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        // The first label stored for an account number wins. A later creditor with
                        // the same number does not overwrite the debtor's short name.
                        if (!dictKontenbeschriftungen.ContainsKey(personenkonto.KONTO))
                        {
                            dictKontenbeschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                        }

                    }
                    catch (Exception ex)
                    {
                        // iStart stays 0 here. "OK" from ErrorResult skips the bad line; any other
                        // answer ends the import before the final sort.
                        if (personenkonto.ErrorResult(ex, iStart).ToString() == "OK")
                        {
                            sLine = objReader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // Advancing here, as well as before each continue, is what moves the loop to
                    // the next record.
                    sLine = objReader.ReadLine();
                }
            }
            // Sorts the whole list numerically by account, including entries added before this
            // call. A non-numeric KONTO would throw here.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads creditor master records using the same line parsing, account conversion and field
        /// positions as Debitoren. Results go to ListeStammKreditoren with type "K".
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;
            long iStart = 0;
            // As with debtors, reading stops at end of file or at the first empty line.
            using (StreamReader objReader = new StreamReader(path, encoding))
            {
                string sLine = objReader.ReadLine();
                while (!string.IsNullOrEmpty(sLine))
                {
                    Personenkonto personenkonto = new Personenkonto();
                    string[] zlist;
                    try
                    {
                        sr = new StringReader(sLine);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        zlist = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    }
                    catch (Exception)
                    {
                        sr = new StringReader(sLine);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { "\t" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        zlist = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    }

                    try
                    {
                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // A numeric old account loses its leading zeros before the chart
                        // conversion.
                        personenkonto.AltKonto = (zlist[0]).Replace("\"", "").Substring(0, 8).TrimEnd();
                        if (double.TryParse(personenkonto.AltKonto, out double result1))
                        {
                            personenkonto.AltKonto = result1.ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // Non-numeric converted accounts are rejected into the hint list when
                        // account-frame change is off, and skipped silently when it is on.
                        if (!double.TryParse(personenkonto.KONTO, out double result))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                sLine = objReader.ReadLine();
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    sLine = objReader.ReadLine();
                                    continue;
                                }
                            }
                        }

                        //Kreditorenkontenermittlung----------------------------------------------------------------------------------------------
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // The same multiplier as for debtors is applied before the range test.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // The range test uses the creditor bounds from faktoren instead of the
                        // debtor bounds.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            // OK records a hint and skips the line; any other answer ends the
                            // creditor import without sorting.
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                sLine = objReader.ReadLine();
                                continue;
                            }
                            else { return; }
                        }

                        // The same minimum record length of 573 quote-free characters applies;
                        // shorter lines go to the catch.
                        personenkonto.KURZBEZ = (zlist[0]).Replace("\"", "").Substring(9, 32).TrimEnd();
                        personenkonto.BEZEICHNUNG = (zlist[0]).Replace("\"", "").Substring(142, 39).TrimEnd();
                        personenkonto.BEZEICHNUNG2 = (zlist[0]).Replace("\"", "").Substring(182, 39).TrimEnd();
                        personenkonto.BEZEICHNUNG3 = (zlist[0]).Replace("\"", "").Substring(222, 39).TrimEnd();
                        personenkonto.STRASSE = (zlist[0]).Replace("\"", "").Substring(262, 39).TrimEnd();
                        personenkonto.LAND = (zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd();
                        personenkonto.LAND = personenkonto.LAND.Replace("0", "").Replace("1", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("2", "").Replace("3", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("4", "").Replace("5", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("6", "").Replace("7", "");
                        personenkonto.LAND = personenkonto.LAND.Replace("8", "").Replace("9", "");
                        // The same country rule as for debtors: "DE" becomes "D", and the ISO code
                        // is set only when the trimmed field has two characters.
                        if ((zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd().Length == 2)
                        {
                            personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                            personenkonto.LandIsoCode = (zlist[0]).Replace("\"", "").Substring(302, 2).TrimEnd();
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("0", "").Replace("1", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("2", "").Replace("3", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("4", "").Replace("5", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("6", "").Replace("7", "");
                            personenkonto.LandIsoCode = personenkonto.LandIsoCode.Replace("8", "").Replace("9", "");
                        }
                        personenkonto.PLZ = (zlist[0]).Replace("\"", "").Substring(305, 5).TrimEnd();
                        personenkonto.ORT = (zlist[0]).Replace("\"", "").Substring(311, 33).TrimEnd();
                        personenkonto.KUNDENNUMMER = (zlist[0]).Replace("\"", "").Substring(345, 24).TrimEnd();
                        personenkonto.STEUERNUMMER = (zlist[0]).Replace("\"", "").Substring(370, 19).TrimEnd();
                        personenkonto.USTID = (zlist[0]).Replace("\"", "").Substring(390, 14).TrimEnd();
                        personenkonto.BANKKONTO1 = (zlist[0]).Replace("\"", "").Substring(494, 34).TrimEnd();
                        personenkonto.IBAN1 = (zlist[0]).Replace("\"", "").Substring(529, 33).TrimEnd();
                        personenkonto.SWIFT1 = (zlist[0]).Replace("\"", "").Substring(563, 10).TrimEnd();
                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        // The account is added only if no debtor or earlier creditor already
                        // registered that number.
                        if (!dictKontenbeschriftungen.ContainsKey(personenkonto.KONTO))
                        {
                            dictKontenbeschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                        }

                    }
                    catch (Exception ex)
                    {
                        // "OK" skips the failing line; any other answer aborts the remaining
                        // creditor lines.
                        if (personenkonto.ErrorResult(ex, iStart).ToString() == "OK")
                        {
                            sLine = objReader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    sLine = objReader.ReadLine();
                }
            }
            // Sorts numerically by account across the whole creditor list.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion
    }
}
