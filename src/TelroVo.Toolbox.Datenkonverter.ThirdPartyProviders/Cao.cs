/*
 * Recognises a set of CSV exports from the sales program, derives the client master record from
 * the export's index.xml, and turns three export files into bookings and debtor accounts. The host
 * first calls CanConvert to detect the exports. It then calls MandantenstammAusWirtschaftsjahr for
 * the client record and finally DatenEinlesen. DatenEinlesen locates the CSV files and hands each
 * one to its own reader. All readers append to the same ThirdPartyProvidersImport instance in a
 * fixed order, and all decode text with the shared encoding property. Rows rejected during account
 * mapping go to the static hint lists of ThirdPartyProvidersImport instead of the booking list.
 */
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using System.IO;
using System.Xml;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using System;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider adapter whose feature flags are mostly constant. Only the three booking readers and
    /// the client-record step hold real logic; the adapter keeps no state between calls apart from
    /// the settable properties and the encoding.
    /// </summary>
    public class Cao : IThirdPartyProvider
    {
        #region Eigenschaften
        /// <summary>
        /// Fixed preparation-type string reported to the host; it never changes at runtime.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// These three flags are plain auto-properties; this class only stores them and never reads
        /// them itself.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        #region FiBu Verwaltung
        /// <summary>
        /// Feature flags read by the host as Enabled/Checked pairs. Of these pairs, only Buchungen,
        /// Debitoren and Finanzbuchhaltung report both values as true.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return false; } }
        public bool chk_Kreditoren_Checked { get { return false; } }

        /// <summary>
        /// The client step is reported as checked but not enabled, so it is active without being
        /// switchable through this flag pair.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return false; } }
        public bool chk_Sachkonten_Checked { get { return false; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }
        #endregion

        /// <summary>
        /// Documents, free fields, standard account skipping and debtor/creditor prefixes are all
        /// off, and both prefix values are 0.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Cao does not override ToString, so this yields the full type name ending in ".Cao".
        /// Callers use Split('.').Last() on it to get the short provider name "Cao", which is
        /// stored as Mandantenstamm.Provider.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }
        #endregion

        /// <summary>
        /// Prüft anhand mitgelieferter Dateien, ob die Daten auch vom gleichen Anbieter kommen
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Detection matches only by file name, never by content. A name matches when it merely
            // contains one of these two strings after lower-casing, so a file such as
            // "x_vk-rechnungen.csv" also counts.
            string vkRechnungenDateiName = "vk-rechnungen.csv";
            string indexCsvDateiName = "index.csv";
            bool vkRechnungenExists = false;
            bool indexCsvExists = false;
            // Only the name part of each path is tested; directories in the path play no role.
            foreach (var datei in FremdanbieterInfos)
            {
                var Fileinfo = new FileInfo(datei);
                if (Fileinfo.Name.ToLower().Contains(vkRechnungenDateiName))
                {
                    vkRechnungenExists = true;
                }
                if (Fileinfo.Name.ToLower().Contains(indexCsvDateiName))
                {
                    indexCsvExists = true;
                }
            }
            // Both marker files must be present. An empty input sequence therefore returns false,
            // and duplicate matches change nothing.
            return vkRechnungenExists & indexCsvExists;
        }

        /// <summary>
        /// Erfasst die Parameter nur bei eingebetteten Kanzleiprogrammen
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // Returns a new list on every call, so callers cannot change the list used by
            // SetControls.
            return new List<string>
            {
                "CAO"
            };
        }

        /// <summary>
        /// Nur bei eingebetteten Kanzleiprogrammen aktiviert
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Returns true only when ProviderName equals "CAO" exactly; the comparison is ordinal
            // and case-sensitive, so "cao" gives false.
            bool valid = false;
            foreach (var EP in EmbeddedProvider())
            {
                if (EP == ProviderName)
                {
                    valid = true;
                    break;
                }
            }
            return valid;
        }

        /// <summary>
        /// Ermittelt den Mandantenstamm für eingebettete Kanzleiprogammen
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds exactly one Mandantenstamm and always returns it inside a one-element list.
            // The outcome is signalled through its Result and Mandantennummer fields, not through
            // the list length.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();
            var Mandantenstamm_Import = new Mandantenstamm();

            // Only the literal value "manuell" triggers the manual check. Any other detection mode
            // is treated as already successful.
            if (ErkennungArt == "manuell")
            {
                // The manual check receives the import record and is expected to fill its Result;
                // that field decides the next branch.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm_Import);
            }
            else
            {
                Mandantenstamm_Import.Result = true;
            }
            if (Mandantenstamm_Import.Result == false)
            {
                // When ErrorResult returns "OK", the record goes back at once with an empty client
                // number. Any other answer falls through to the dtb_mandant2.csv lookup at the
                // end, so a failed record can still receive stored master data there.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm_Import.Mandantennummer = string.Empty;
                    ListeMandantenstamm.Add(Mandantenstamm_Import);
                    return ListeMandantenstamm;
                }
            }
            else
            {
                #region Jahre ermitteln
                List<string> ListeDesKonfiguration = new List<string>();
                // Counts index.xml files in the whole period folder tree. More than one is treated
                // as several fiscal years, and the method stops with Result set to false and an
                // empty client number.
                ListeDesKonfiguration = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (ListeDesKonfiguration.Count > 1)
                {
                    // The count and the short provider name are handed to the error routine. Its
                    // answer is kept in Ergebniss but does not change the early return.
                    string Ergebniss = Mandantenstamm_Import.Error_AnzahlJahre_Result(ListeDesKonfiguration.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ListeDesKonfiguration.Clear();
                    Mandantenstamm_Import.Mandantennummer = string.Empty;
                    Mandantenstamm_Import.Result = false;
                    ListeMandantenstamm.Add(Mandantenstamm_Import);
                    return ListeMandantenstamm;
                }
                #endregion
                // At this point at most one index.xml exists, so this loop runs zero or one time.
                foreach (var datei in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                {
                    try
                    {
                        FileInfo selectedFileInfo = new FileInfo(datei);
                        string MandantenOrdner = selectedFileInfo.Directory.Name;
                        List<string> WirtschaftsjahrListe = new List<string>();
                        // Any failure from here on is caught per file and shown as an information
                        // box. The record then keeps whatever fields were set before the failure.
                        XmlDocument WirtschaftsjahrXml = new XmlDocument();
                        WirtschaftsjahrXml.Load(selectedFileInfo.FullName);
                        XmlNodeList xnList = WirtschaftsjahrXml.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int j = 0; j < xnList.Count; j++)
                        {
                            // Each DataSupplier element contributes its inner XML with every "/"
                            // removed. Removing the slash turns closing tags like "</Name>" into
                            // "<Name>", so the tag markers below also act as separators. Slashes
                            // inside the values are lost as well.
                            WirtschaftsjahrListe.Add(xnList[j].InnerXml.Replace("/", ""));
                        }
                        // Example: inner XML "<Name>N<Name><Location>a b p
                        // o<Location><Comment>c<Comment>" splits into "", "N", "", "a b p o", "",
                        // "c", "". Index 1 is therefore the name and index 3 the location.
                        string[] Split = new string[3] { "<Name>", "<Location>", "<Comment>" };
                        for (int i = 0; i < WirtschaftsjahrListe.Count; i++)
                        {
                            var Daten = WirtschaftsjahrListe[i].Split(Split, StringSplitOptions.None);
                            // InnerXml keeps entities escaped, so an ampersand in the name arrives
                            // as "&amp;" and is written as "und".
                            var Name1_Firma = Daten[1].Replace("&amp;", "und");
                            // The location must hold at least four space-separated tokens. Tokens
                            // 0 and 1 form the street, token 2 the postal code and token 3 the
                            // city; anything after token 3 is dropped. Fewer tokens throw
                            // IndexOutOfRangeException, which the catch below shows as a message.
                            var AdresseOrt = Daten[3].Split(' ');
                            // Every DataSupplier entry overwrites the same record, so with several
                            // entries the last one wins.
                            Mandantenstamm_Import.Name1 = Name1_Firma;
                            Mandantenstamm_Import.Kurzbezeichnung = Name1_Firma;
                            Mandantenstamm_Import.Strasse = AdresseOrt[0] + " " + AdresseOrt[1];
                            Mandantenstamm_Import.Plz = AdresseOrt[2];
                            Mandantenstamm_Import.Ort = AdresseOrt[3];
                            // The folder of index.xml is remembered as the path of the original
                            // accounting data.
                            Mandantenstamm_Import.PathOriginalFibu = selectedFileInfo.DirectoryName;
                            Mandantenstamm_Import.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
            List<string> ListeDesstammes = new List<string>();
            // If any dtb_mandant2.csv exists anywhere below the period folder, the stored master
            // data routine receives the record together with all found paths.
            ListeDesstammes = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (ListeDesstammes.Count > 0)
            {
                Mandantenstamm_Import.MandantenstammGespeichert(Mandantenstamm_Import, ListeDesstammes);
            }
            ListeMandantenstamm.Add(Mandantenstamm_Import);
            return ListeMandantenstamm;
        }

        /// <summary>
        /// Der convert Vorgang nur für eingebetteten Kanzleiprogammen
        /// Sammelt alle Informationen (FiBu-Daten, das Original vom 3rd Provider)
        /// Führt die Daten zusammen, damit der Convert Vorgang anhand der Klasse durchgeführt werden kann
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region CSV Dokumenten-Namen definieren
            // File names are compared with the lower-cased actual names by exact equality. This is
            // stricter than the Contains test in CanConvert.
            var EkRechnungenDatenname = "ek-rechnungen.csv";
            var VkKassenbuchungDatenname = "vk-kasse.csv";
            var VkRechungenDatenname = "vk-rechnungen.csv";
            #endregion
            #region Dateienpaths ermitteln
            FileInfo fileinfo;
            var Path_EK_Rechnungen = String.Empty;
            var Path_VK_Kasse = String.Empty;
            var Path_VK_Rechnungen = String.Empty;
            // Searches Path_Import recursively. If the same file name appears in several
            // subfolders, the path enumerated last is kept.
            foreach (var path in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileinfo = new FileInfo(path);
                string Dateiname = fileinfo.Name.ToLower();
                if (Dateiname.Equals(EkRechnungenDatenname))
                {
                    // A file is only picked up when bookings or debtors are requested. With both
                    // options off, all three paths stay empty and nothing is read.
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)
                    {
                        Path_EK_Rechnungen = fileinfo.FullName;
                    }
                }
                else if (Dateiname.Equals(VkKassenbuchungDatenname))
                {
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)
                    {
                        Path_VK_Kasse = fileinfo.FullName;
                    }
                }
                else if (Dateiname.Equals(VkRechungenDatenname))
                {
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)
                    {
                        Path_VK_Rechnungen = fileinfo.FullName;
                    }
                }
            }
            #endregion
            #region CSV einlesen und Bearbeiten
            // The readers run in a fixed order: purchase invoices, then cash sales, then sales
            // invoices. Each appends to the shared ListeBuchung, so its entries appear in this
            // order. Only the old chart of accounts is passed on.
            if (!string.IsNullOrEmpty(Path_EK_Rechnungen))
            {
                BuchungenEkRechnungen(Path_EK_Rechnungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_VK_Kasse))
            {
                BuchungenVkKasse(Path_VK_Kasse, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Path_VK_Rechnungen))
            {
                BuchungenVkRechnungen(Path_VK_Rechnungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
        }

        /// <summary>
        /// Turns each purchase-invoice row into one booking. The expense account comes from
        /// whichever of columns 9 to 12 holds the first non-zero amount, and the counter account is
        /// taken from column 3.
        /// </summary>
        private void BuchungenEkRechnungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Daten einlesen
            var ListeImportDaten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // One-based row counter that also counts skipped rows. It is the row number handed to
            // the error routine.
            int Zaehler = 0;
            foreach (var Items in ListeImportDaten)
            {
                Zaehler = Zaehler + 1;
                var Buchung = new Buchung();
                var Unterkonto = new Unterkonto();
                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.BUCHUNGSKREIS = 0;
                    #region Konten erstellen
                    ulong EinnahmenAufban16_drei = 0;
                    ulong EinnahmenAufban19_drei = 0;
                    ulong FreierAufban_vier = 0;
                    // Account numbers depend on the old chart of accounts: "3" selects the 3xxx
                    // accounts and "4" the 5xxx accounts.
                    if (faktoren.Skr_Alt == "3")
                    {
                        EinnahmenAufban16_drei = 3400;
                        EinnahmenAufban19_drei = 3300;
                        FreierAufban_vier = 3100;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        EinnahmenAufban16_drei = 5400;
                        EinnahmenAufban19_drei = 5300;
                        FreierAufban_vier = 5100;
                    }
                    else
                    {
                        // Any other chart shows a message. The break then leaves the row loop, so
                        // no rows of this file are booked, although the list is still cleared
                        // afterwards.
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        break;
                    }
                    #endregion
                    // Columns 9 to 12 are tested in order, and the first one that is not zero
                    // decides account and tax key. Example with chart "3": columns 9 and 10 are
                    // "0" and column 11 is "19,00", so the account is 3300 with key "8". Parsing
                    // uses the current culture. A non-numeric value throws and goes to the catch
                    // below.
                    if (Convert.ToDouble(Items[9].Replace("\"", "")) != 0)
                    {
                        #region Einnahmen Frei
                        Buchung.AltKonto = FreierAufban_vier.ToString();
                        Buchung.BUCHSTEUERSL = "50";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[10].Replace("\"", "")) != 0)
                    {
                        #region Einnahmen aufban 16%
                        Buchung.AltKonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "9";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[11].Replace("\"", "")) != 0)
                    {
                        #region Einnahmen aufban 19 %
                        Buchung.AltKonto = EinnahmenAufban19_drei.ToString();
                        Buchung.BUCHSTEUERSL = "8";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[12].Replace("\"", "")) != 0)
                    {
                        #region Einnahmen aufban 16%
                        Buchung.AltKonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "9";
                        #endregion
                    }
                    else
                    {
                        #region Einnahmen Frei
                        Buchung.AltKonto = FreierAufban_vier.ToString();
                        Buchung.BUCHSTEUERSL = "50";
                        #endregion
                    }
                    #region Registerkarte Parameter -> "Ist Konto auszuschliessen (ja/nein)"
                    // Round-tripping through double normalises numeric account strings; for
                    // example "03300" becomes "3300". Non-numeric strings are left as they are.
                    double Result;
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        Buchung.AltKonto = Result.ToString();
                    }
                    bool SkipKontenTrue = false;
                    // Numeric accounts are checked for exclusion as whole numbers, others as raw
                    // text. An excluded account drops the row without a message.
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                    }
                    if (SkipKontenTrue)
                    {
                        continue;
                    }
                    #endregion
                    // Maps the old account into the new chart. A rejected account is collected in
                    // the static hint list, and the row is skipped without counting as an error.
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    // The counter account is the only account read from the file in this reader.
                    // It is normalised the same way as the main account.
                    Buchung.AltGegenkonto = Items[3].Replace("\"", "");
                    if (double.TryParse(Buchung.AltGegenkonto, out Result))
                    {
                        Buchung.AltGegenkonto = Result.ToString();
                    }
                    Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    // A zero amount drops the row, but only after both accounts have been checked.
                    // A rejected account therefore still lands in the hint list even when the
                    // amount is zero.
                    Buchung.BETRAG = Convert.ToDouble(Items[2].Replace("\"", ""));
                    if (Buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    // The document date is parsed with the current culture and rebuilt as
                    // dd.MM.yyyy. For example, day 5 of month 7 becomes "05.07." followed by the
                    // year. The later Parse calls rely on this exact form.
                    var BelegDatum = Items[13].Replace("\"", "");
                    long Jahr = DateTime.Parse(BelegDatum).Year;
                    string Monat = DateTime.Parse(BelegDatum).Month.ToString();
                    if (Monat.Length == 1) { Monat = "0" + Monat; }
                    string Tag = DateTime.Parse(BelegDatum).Day.ToString();
                    if (Tag.Length == 1) { Tag = "0" + Tag; }
                    Buchung.BELEGDATUM = Tag + "." + Monat + "." + Jahr;
                    // The parsed document date is checked against the booking date before the
                    // fiscal-year month is derived from it.
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.BELEGNR = Items[17].Replace("\"", "");
                    Buchung.WjMonat = DateTime.Parse(Buchung.BELEGDATUM).Month;
                    // The booking date comes from the factor object's mapping of the document
                    // month. Its month and year are stored separately for calendar-year grouping.
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchung.Buchungssatznummer = Items[0].Replace("\"", "");
                    // Semicolons are removed from the text because they are the field separator of
                    // the import and export format.
                    Buchung.BUCHUNGSTEXT = Items[18].Replace("\"", "").Replace(";", "");
                    Buchung.SortNumber = Buchung.BELEGNR;
                    // Both accounts must now convert to Int64. A non-numeric counter account
                    // throws here, so the row is handled by the catch instead of being added.
                    Buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchung.AltKonto), faktoren);
                    Buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchung.AltGegenkonto), faktoren);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    // Shows the error for this row number. On "OK" the next row follows; any other
                    // answer abandons the rest of the file and skips the Clear below.
                    if (Buchung.ErrorResult(ex, Zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeImportDaten.Clear();
        }

        /// <summary>
        /// Turns each cash-sale row into one booking. The cash register chosen by column 6 is the
        /// main account, and the revenue account from columns 11 to 14 becomes the counter account.
        /// </summary>
        private void BuchungenVkKasse(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var ListeImportDaten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int Zaehler = 0;
            foreach (var Items in ListeImportDaten)
            {
                Zaehler = Zaehler + 1;
                var Buchung = new Buchung();
                var Unterkonto = new Unterkonto();
                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.BUCHUNGSKREIS = 0;
                    #region Konten erstellen
                    ulong EinnahmenAufban16_drei = 0;
                    ulong EinnahmenAufban19_drei = 0;
                    ulong FreierAufban_drei = 0;
                    ulong Kasse_drei = 0;
                    ulong ckasse_drei = 0;

                    // Chart "3" uses 8xxx revenue accounts with cash accounts 1000/1001. Chart "4"
                    // uses 4xxx revenue accounts with 1600/1601.
                    if (faktoren.Skr_Alt == "3")
                    {
                        EinnahmenAufban16_drei = 8400;
                        EinnahmenAufban19_drei = 8300;
                        FreierAufban_drei = 8100;
                        Kasse_drei = 1000;
                        ckasse_drei = 1001;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        EinnahmenAufban16_drei = 4400;
                        EinnahmenAufban19_drei = 4300;
                        FreierAufban_drei = 4100;
                        Kasse_drei = 1600;
                        ckasse_drei = 1601;
                    }
                    else
                    {
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        break;
                    }
                    #endregion
                    // Column 6 value "1" selects the first cash account and "2" the second. The
                    // comparison is on the text after quotes are removed.
                    if (Items[6].Replace("\"", "") == "1")
                    {
                        Buchung.AltKonto = Kasse_drei.ToString();
                    }
                    else if (Items[6].Replace("\"", "") == "2")
                    {
                        Buchung.AltKonto = ckasse_drei.ToString();
                    }
                    double Result;
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        Buchung.AltKonto = Result.ToString();
                    }
                    #region Registerkarte Parameter -> "Ist Konto auszuschliessen (ja/nein)"
                    bool SkipKontenTrue = false;
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                    }
                    if (SkipKontenTrue)
                    {
                        continue;
                    }
                    #endregion
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    // Columns 11 to 14 are tested in order as in the purchase reader, but with
                    // keys "1", "3" and "2". Example with chart "4": column 11 is zero and column
                    // 12 is non-zero, so the counter account is 4400 with key "3".
                    if (Convert.ToDouble(Items[11].Replace("\"", "")) != 0)
                    {
                        #region EinnahmenFrei
                        Buchung.AltGegenkonto = FreierAufban_drei.ToString();
                        Buchung.BUCHSTEUERSL = "1";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[12].Replace("\"", "")) != 0)
                    {
                        #region AufBan16
                        Buchung.AltGegenkonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "3";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[13].Replace("\"", "")) != 0)
                    {
                        #region Aufban 19
                        Buchung.AltGegenkonto = EinnahmenAufban19_drei.ToString();
                        Buchung.BUCHSTEUERSL = "2";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[14].Replace("\"", "")) != 0)
                    {
                        #region AufBan16
                        Buchung.AltGegenkonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "3";
                        #endregion
                    }
                    else
                    {
                        #region Einnahmen frei
                        Buchung.AltGegenkonto = FreierAufban_drei.ToString();
                        Buchung.BUCHSTEUERSL = "1";
                        #endregion
                    }
                    if (double.TryParse(Buchung.AltGegenkonto, out Result))
                    {
                        Buchung.AltGegenkonto = Result.ToString();
                    }
                    Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    // The amount comes from column 1 and the document date from column 7. A zero
                    // amount drops the row after the accounts have been checked.
                    Buchung.BETRAG = Convert.ToDouble(Items[1].Replace("\"", ""));
                    if (Buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    var BelegDatum = Items[7].Replace("\"", "");
                    long Jahr = DateTime.Parse(BelegDatum).Year;
                    string Monat = DateTime.Parse(BelegDatum).Month.ToString();
                    if (Monat.Length == 1) { Monat = "0" + Monat; }
                    string Tag = DateTime.Parse(BelegDatum).Day.ToString();
                    if (Tag.Length == 1) { Tag = "0" + Tag; }
                    Buchung.BELEGDATUM = Tag + "." + Monat + "." + Jahr;
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    // Cash rows carry no document number, so one is built from the row counter.
                    // The third row becomes "Kassenbuchung3", and skipped rows still use up their
                    // numbers.
                    Buchung.BELEGNR = "Kassenbuchung" + Zaehler;
                    Buchung.WjMonat = DateTime.Parse(Buchung.BELEGDATUM).Month;
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchung.Buchungssatznummer = Items[0].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = Items[8].Replace("\"", "").Replace(";", "");
                    Buchung.SortNumber = Buchung.BELEGNR;
                    Buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchung.AltKonto), faktoren);
                    Buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchung.AltGegenkonto), faktoren);
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    if (Buchung.ErrorResult(ex, Zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            ListeImportDaten.Clear();
        }

        /// <summary>
        /// Turns each sales-invoice row into a booking on the customer account from column 6
        /// against a revenue account from columns 10 to 13. It also collects one debtor master
        /// record per distinct converted customer account.
        /// </summary>
        private void BuchungenVkRechnungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Debtors are gathered locally and only copied to the import object after all rows are
            // read. An early return therefore leaves ListeStammDebitoren untouched.
            List<Buchung> ListeBuchungen_von_CAO = new List<Buchung>();
            List<Personenkonto> Liste_Debitoren = new List<Personenkonto>();
            var ListeImportDaten = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int Zaehler = 0;
            foreach (var Items in ListeImportDaten)
            {
                Zaehler = Zaehler + 1;
                var Buchung = new Buchung();
                var Unterkonto = new Unterkonto();
                var Personenkonto = new Personenkonto();
                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Buchung.BUCHUNGSKREIS = 0;
                    #region Konten erstellen
                    ulong EinnahmenAufban16_drei = 0;
                    ulong EinnahmenAufban19_drei = 0;
                    ulong FreieEinnahmen_drei = 0;

                    if (faktoren.Skr_Alt == "3")
                    {
                        EinnahmenAufban16_drei = 8400;
                        EinnahmenAufban19_drei = 8300;
                        FreieEinnahmen_drei = 8100;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        EinnahmenAufban16_drei = 4400;
                        EinnahmenAufban19_drei = 4300;
                        FreieEinnahmen_drei = 4100;
                    }
                    else
                    {
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        break;
                    }
                    #endregion
                    // The customer account comes straight from column 6. It is normalised, checked
                    // for exclusion and mapped just like the fixed accounts of the other readers.
                    Buchung.AltKonto = Items[6].Replace("\"", "");
                    double Result;
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        Buchung.AltKonto = Result.ToString();
                    }
                    #region Registerkarte Parameter -> "Ist Konto auszuschliessen (ja/nein)"
                    bool SkipKontenTrue = false;
                    if (double.TryParse(Buchung.AltKonto, out Result))
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKontenTrue = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                    }
                    if (SkipKontenTrue)
                    {
                        continue;
                    }
                    #endregion
                    Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    // Columns 10 to 13 choose the revenue account and tax key in the same order
                    // and with the same keys as the cash reader.
                    if (Convert.ToDouble(Items[10].Replace("\"", "")) != 0)
                    {
                        #region EinnahmenFrei
                        Buchung.AltGegenkonto = FreieEinnahmen_drei.ToString();
                        Buchung.BUCHSTEUERSL = "1";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[11].Replace("\"", "")) != 0)
                    {
                        #region AufBan16
                        Buchung.AltGegenkonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "3";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[12].Replace("\"", "")) != 0)
                    {
                        #region Aufban 19
                        Buchung.AltGegenkonto = EinnahmenAufban19_drei.ToString();
                        Buchung.BUCHSTEUERSL = "2";
                        #endregion
                    }
                    else if (Convert.ToDouble(Items[13].Replace("\"", "")) != 0)
                    {
                        #region AufBan16
                        Buchung.AltGegenkonto = EinnahmenAufban16_drei.ToString();
                        Buchung.BUCHSTEUERSL = "3";
                        #endregion
                    }
                    else
                    {
                        #region Einnahmen frei
                        Buchung.AltGegenkonto = FreieEinnahmen_drei.ToString();
                        Buchung.BUCHSTEUERSL = "1";
                        #endregion
                    }
                    if (double.TryParse(Buchung.AltGegenkonto, out Result))
                    {
                        Buchung.AltGegenkonto = Result.ToString();
                    }
                    Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                    if (Buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        continue;
                    }
                    Buchung.BETRAG = Convert.ToDouble(Items[1].Replace("\"", ""));
                    if (Buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    // The document date comes from column 16 and the document number from column
                    // 20. The date is rebuilt as dd.MM.yyyy as in the other readers.
                    var BelegDatum = Items[16].Replace("\"", "");
                    long Jahr = DateTime.Parse(BelegDatum).Year;
                    string Monat = DateTime.Parse(BelegDatum).Month.ToString();
                    if (Monat.Length == 1) { Monat = "0" + Monat; }
                    string Tag = DateTime.Parse(BelegDatum).Day.ToString();
                    if (Tag.Length == 1) { Tag = "0" + Tag; }
                    Buchung.BELEGDATUM = Tag + "." + Monat + "." + Jahr;
                    Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                    Buchung.BELEGNR = Items[20].Replace("\"", "");
                    Buchung.WjMonat = DateTime.Parse(Buchung.BELEGDATUM).Month;
                    Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                    Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    Buchung.Buchungssatznummer = Items[0].Replace("\"", "");
                    Buchung.BUCHUNGSTEXT = Items[8].Replace("\"", "").Replace(";", "");
                    Buchung.SortNumber = Buchung.BELEGNR;
                    Buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchung.AltKonto), faktoren);
                    Buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchung.AltGegenkonto), faktoren);
                    // The booking is stored before the debtor checks, so a debtor rejected below
                    // still leaves its booking in place.
                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);

                    #region Debitoren
                    // The debtor record starts at the fiscal-year beginning and keeps the old
                    // customer account next to the converted one.
                    Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Personenkonto.AltKonto = Buchung.AltKonto;
                    // The conversion uses the old chart and the chart-change flag from the
                    // factors.
                    Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Buchung.AltKonto, faktoren.KrWechselAktiv);

                    #region Registerkarte Parameter -> "Multiplikator Personenkonten"

                    // A multiplier above 1 scales the converted number. For example, 10005 with
                    // multiplier 10 becomes 100050. Values of 1 or less leave it unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    #endregion

                    #region Debitorenkonten Zahlenkreises
                    // The scaled number must lie within the configured debtor range of the new
                    // chart, bounds included.
                    if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // On OK the debtor is put in the static hint list and left out of the
                        // master data, and the next row follows. Any other answer ends the whole
                        // method, so no debtor master data is stored at all.
                        if (Personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    #endregion
                    // Name and short name both come from column 8, the same column used as booking
                    // text.
                    Personenkonto.BEZEICHNUNG = Items[8].Replace("\"", "");
                    Personenkonto.KURZBEZ = Items[8].Replace("\"", "");
                    Personenkonto.TypKonto = "D";
                    Liste_Debitoren.Add(Personenkonto);
                    #endregion
                }
                catch (Exception ex)
                {
                    // As in the other readers, any answer other than "OK" ends the method. Debtors
                    // collected so far are then discarded.
                    if (Buchung.ErrorResult(ex, Zaehler).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            #region Stammdebitoren
            try
            {
                // Sorts by numeric account number. If a number cannot be converted, a message is
                // shown and the unsorted order is kept.
                Liste_Debitoren = Liste_Debitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Debitoren");
            }

            // Grouping keeps the order in which each account first appears. The first record of
            // each group becomes the master record. Example: rows with accounts 10005, 10005 and
            // 10007 yield two debtors, and the name of 10005 comes from its first row.
            var Query = Liste_Debitoren.GroupBy(position => position.KONTO).Select(Group => Group);
            foreach (var x in Query)
            {
                thirdPartyProvidersImport.ListeStammDebitoren.Add(x.First());
            }
            #endregion
        }

        /// <summary>
        /// Code page 1252 is the default text decoding for all three readers. A caller that needs
        /// another encoding must set it before DatenEinlesen.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    }
}
