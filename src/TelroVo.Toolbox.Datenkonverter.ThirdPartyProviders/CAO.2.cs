/*
 * Reads exports from one bookkeeping source and turns them into booking records and client and
 * debtor master data for the converter. CanConvert recognises the source from a file list,
 * MandantenstammAusWirtschaftsjahr fills one Mandantenstamm from an index.xml file, and
 * DatenEinlesen finds up to three CSV exports and hands each to its own private reader. Each
 * reader turns rows into Buchung objects and adds them to the ListeBuchung of the passed
 * ThirdPartyProvidersImport. Rows whose accounts are rejected go to the static hint lists on
 * ThirdPartyProvidersImport. The sales invoice reader also builds debtor master records, removes
 * duplicates by account and adds them to ListeStammDebitoren.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using MessageBox = System.Windows.Forms.MessageBox;
using System.Text.RegularExpressions;
using DialogResult = System.Windows.Forms.DialogResult;
using System.IO;
using System.Security.Cryptography;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;



namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for the converter; most capability properties return fixed values, and the only
    /// mutable state is the four auto-properties, of which only encoding is read by the shown code.
    /// </summary>
    public class Cao : IThirdPartyProvider
    {
        #region Interface

        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }
        public bool Automatically { get; set; }
        /// <summary>
        /// Code page 1252 is the encoding used by all three CSV readers when they call
        /// Faktoren.PrepareData; it is settable, so a caller can change how the exports' non-ASCII
        /// characters are decoded.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252); //Windows(1252);
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung
        {
            get { return false; }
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
        /// <summary>
        /// Buchungen, Debitoren and Finanzbuchhaltung are the only areas this provider reports as
        /// both enabled and checked; Mandant is reported checked but not enabled, and every other
        /// area returns false for both.
        /// </summary>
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
            get { return false; }
        }
        public bool chk_Kreditoren_Checked
        {
            get { return false; }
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
            get { return false; }
        }
        public bool chk_Sachkonten_Checked
        {
            get { return false; }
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
            get { return false; }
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
        /// Cao does not override ToString, so this yields the fully qualified type name; callers
        /// below take the part after the last dot, giving "Cao" as the provider name stored on
        /// Mandantenstamm.
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }

        #endregion Interface
        #region Methoden

        /// <summary>
        /// Returns true only when the list holds both a path whose file name contains
        /// "vk-rechnungen.csv" and one whose name contains "index.csv", in any order and in
        /// different entries; an empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string search1 = "vk-rechnungen.csv";
            string search2 = "index.csv";
            bool result1 = false;
            bool result2 = false;
            bool result = false;

            foreach (string source in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(source);
                // Lower-casing makes the test case-insensitive, and Contains lets names with extra
                // text around the key also match, so "old-index.csv" counts for the second key.
                if (fi.Name.ToLower().Contains(search1))
                {
                    result1 = true;
                }
                if (fi.Name.ToLower().Contains(search2))
                {
                    result2 = true;
                }
            }
            result = result1 && result2;
            return result;
        }

        /// <summary>
        /// Builds a new list on every call, holding one provider name; SetControls compares against
        /// it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> list = new List<string>();
            list.Add("CAO");
            return list;
        }

        /// <summary>
        /// Returns true when ProviderName equals an entry of EmbeddedProvider exactly, with
        /// case-sensitive ordinal string equality; null or any other spelling gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            EmbeddedProvider();
            foreach (string str in EmbeddedProvider())
            {
                if (str == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Builds a list that holds exactly one Mandantenstamm on every return path. In manual mode
        /// the source is checked first; in any other mode the check is taken as passed. The client
        /// name and address come from the DataSupplier element of a single index.xml found under
        /// PathZeitraum. A saved dtb_mandant2.csv under the same folder is then handed to
        /// MandantenstammGespeichert.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse _analyse            = new Analyse();
            List<Mandantenstamm> ErgListMst   = new List<Mandantenstamm>();
            
            FileInfo fi            = default(FileInfo);
            Mandantenstamm Mst     = new Mandantenstamm();
            // Only the exact string "manuell" triggers the check; FremdanbieterCheckManuell is
            // expected to set Mst.Result.
            if (ErkennungArt == "manuell")
            {
                _analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mst);
            }
            else
            {
                Mst.Result = true;
            }
            if (Mst.Result == false)
            {
                // When the failed check's ErrorResult answers "OK", the method returns at once
                // with an empty client number; for any other answer it skips the XML step but
                // still runs the dtb_mandant2.csv lookup below.
                if (_analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mst.Mandantennummer = string.Empty;
                    ErgListMst.Add(Mst);
                    return ErgListMst;
                }
            }
            else
            {
                List<string> files = new List<string>();
                // More than one index.xml anywhere below PathZeitraum is treated as more than one
                // year of data: the count and the short class name are passed to
                // Error_AnzahlJahre_Result, and a failed record with an empty client number is
                // returned.
                files = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                if (files.Count > 1)
                {
                    Mst.Error_AnzahlJahre_Result(files.Count, NameDerKlasse.Split('.').Last()).ToString();
                    files.Clear();
                    Mst.Mandantennummer = string.Empty;
                    Mst.Result = false;
                    ErgListMst.Add(Mst);
                    return ErgListMst;
                }

                // After the count check at most one file is left, so this loop runs zero or one
                // time and enumerates the folder a second time.
                foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                {
                    try
                    {
                        fi = new FileInfo(file);
                        string ordner = fi.Directory.Name;
                        List<string> m_Bezeichnung = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        // With no resolver, XmlDocument does not fetch external DTDs or entities
                        // while loading the file.
                        doc.XmlResolver = null;
                        doc.Load(fi.FullName);
                        // Every DataSupplier element anywhere under the root is collected, and
                        // each one in turn overwrites the same Mst fields, so the last one in
                        // document order decides the result.
                        XmlNodeList xmlLst = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < xmlLst.Count; i++)
                        {
                            // Removing every "/" turns closing tags into copies of the opening
                            // tags, so "<Name>A</Name><Location>B</Location><Comment>C</Comment>"
                            // becomes "<Name>A<Name><Location>B<Location><Comment>C<Comment>",
                            // which the split below can cut into fields; slashes inside the text
                            // are lost too.
                            m_Bezeichnung.Add(xmlLst[i].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i < m_Bezeichnung.Count; i++)
                        {
                            // For the example above the split gives "", "A", "", "B", "", "C", "":
                            // index 1 is the name and index 3 the location. This requires Name to
                            // come before Location, with at most one tag-only gap between them.
                            var Bezeichnung = m_Bezeichnung[i].Split(new[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // InnerXml keeps ampersands escaped as "&amp;", so they are replaced
                            // here by the word "und" rather than shown as an entity.
                            string Mandantenname = Bezeichnung[1].Replace("&amp;", "und");
                            char[] adresse = { ' ' };
                            // The location is split on single spaces and read as street word,
                            // house number, postal code and city, so "Hauptstr 5 12345
                            // Musterstadt" gives Strasse "Hauptstr 5", Plz "12345" and Ort
                            // "Musterstadt"; fewer than four tokens throws and ends up in the
                            // message box below.
                            string[] mandantenadresse = Bezeichnung[3].Split(adresse);
                            Mst.Name1 = Mandantenname;
                            Mst.Kurzbezeichnung = Mandantenname;
                            Mst.Strasse = mandantenadresse[0] + " " + mandantenadresse[1];
                            Mst.Plz = mandantenadresse[2];
                            Mst.Ort = mandantenadresse[3];
                            Mst.PathOriginalFibu = fi.DirectoryName;
                            Mst.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure while reading the file is shown to the user and swallowed,
                        // so Mst keeps whatever fields were set before the exception and is still
                        // returned below.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }

            // Runs on both the success path and the failed-check path that was not answered "OK";
            // every matching file below PathZeitraum is passed along after the XML fields have
            // been set.
            List<string> files2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (files2.Count > 0)
            {
                Mst.MandantenstammGespeichert(Mst, files2);
            }
            ErgListMst.Add(Mst);
            return ErgListMst;
        }

        /// <summary>
        /// Scans every CSV below faktoren.Path_Import, recursively, for three export names. A path
        /// is kept only when bookings or debtors are selected. The readers then run in a fixed
        /// order: the ek file, the cash file, then the sales invoices. With no matching files,
        /// nothing is added.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi            = default(FileInfo);
            string    path_ek_Rechn       = string.Empty;
            string    path_vk_Kasse       = string.Empty;
            string    path_vk_Rechn       = string.Empty;
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv",SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                // Names are compared in lower case and must match exactly, unlike the substring
                // test in CanConvert; if several folders hold the same name, the last one
                // enumerated wins.
                string Namen_CSV_Datei = fi.Name.ToLower();

                #region verarbeiten
                if (      Namen_CSV_Datei.Equals("ek-rechnungen.csv"))
                {
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)    //Für Debitoren und Buchungen müssen nach den Ausgangsrechnungen gesucht werden
                    {
                        path_ek_Rechn = fi.FullName;
                    }
                }
                else if ( Namen_CSV_Datei.Equals("vk-kasse.csv"))
                {
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)    //Für Debitoren und Buchungen müssen nach den Ausgangsrechnungen gesucht werden
                    {
                        path_vk_Kasse = fi.FullName;
                    }
                }
                else if ( Namen_CSV_Datei.Equals("vk-rechnungen.csv"))
                {
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren)    //Für Debitoren und Buchungen müssen nach den Ausgangsrechnungen gesucht werden
                    {
                        path_vk_Rechn = fi.FullName;
                    }
                }

                #endregion verarbeiten
            }
            // The three readers are called in this order whatever order the files were found in,
            // so their bookings are added to ListeBuchung in this order.
            if (!string.IsNullOrEmpty(path_ek_Rechn))
            {
                BuchungenEkRechnungen(path_ek_Rechn, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_vk_Kasse))
            {
                BuchungenVkKasse(path_vk_Kasse, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_vk_Rechn))
            {
                BuchungenVkRechnungen(path_vk_Rechn, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        #endregion Methoden
        #region private

        /// <summary>
        /// Turns each row of the ek export into one Buchung. The account is a fixed revenue-range
        /// account chosen by which of columns 9 to 12 is non-zero, and the offset account is taken
        /// from column 3. The amount is in column 2, the date in column 13, the document number in
        /// column 17 and the text in column 18.
        /// </summary>
        private void BuchungenEkRechnungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are split on ";" using the encoding property; count is a 1-based row counter
            // that is passed to ErrorResult and keeps rising for skipped rows.
            List<string[]> Rows = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int count = default(int);
            foreach (string[] Row in Rows)
            {
                count++;
                Buchung buchung           = new Buchung();
                Unterkonto unterkonto     = new Unterkonto();

                try
                {
                    #region Import

                    buchung.MANDANT      = faktoren.Mandant_Nummer_Neu;
                    buchung.BUCHUNGSKREIS = 0;
                    // Despite the local names, in this method SKR 3 sets 3400, 3300 and 3100 and
                    // SKR 4 sets 5400, 5300 and 5100.
                    ulong _8300 = 0;
                    ulong _8400 = 0;
                    ulong _8100 = 0;
                    if (faktoren.Skr_Alt == "3")
                    {
                        _8400 = 3400;
                        _8300 = 3300;
                        _8100 = 3100;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        _8400 = 5400;
                        _8300 = 5300;
                        _8100 = 5100;
                    }
                    else
                    {
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        // For any other chart of accounts the message appears once and break
                        // leaves the row loop at the first row, so nothing from this file is
                        // imported.
                        break;
                    }

                    if (Convert.ToDouble(Row[9].Replace("\"", "")) != 0)
                    {
                        buchung.AltKonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "50";
                    }
                    else if (Convert.ToDouble(Row[10].Replace("\"", "")) != 0)
                    {
                        buchung.AltKonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "9";
                    }
                    else if (Convert.ToDouble(Row[11].Replace("\"", "")) != 0)
                    {
                        buchung.AltKonto = _8300.ToString();
                        buchung.BUCHSTEUERSL = "8";
                    }
                    else if (Convert.ToDouble(Row[12].Replace("\"", "")) != 0)
                    {
                        buchung.AltKonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "9";
                    }
                    else
                    {
                        buchung.AltKonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "50";
                    }

                    // A numeric account is rewritten through double, so text such as "03400"
                    // becomes "3400"; the same normalisation runs in all three readers.
                    double x;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        buchung.AltKonto = x.ToString();
                    }
                    #region SkipKonto_Check
                    // A numeric account is passed to SkipKonto_Check as a whole number; when the
                    // check answers true, the row is dropped without any hint entry.
                    bool Check = false;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (Check) { continue; }
                    #endregion SkipKonto_Check


                    // Ermitteln_Konto maps the old account using kontenrahmen_Alt and the fresh
                    // Unterkonto; if it flags the booking as Abgelehnt, the booking goes to the
                    // static hint list instead of ListeBuchung.
                    buchung.KONTO        = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // The offset account is the raw column 3 value with quotes removed; a numeric
                    // value is normalised, for example "007000" becomes "7000".
                    buchung.AltGegenkonto = Row[3].Replace("\"", "");
                    if (Double.TryParse(buchung.AltGegenkonto, out x))
                    {
                        buchung.AltGegenkonto = x.ToString();
                    }
                    buchung.GEGENKONTO    = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // The zero-amount check comes after both account lookups, so a row with a
                    // rejected account still lands in the hint list even when its amount is zero.
                    buchung.BETRAG                  = Convert.ToDouble(Row[2].Replace("\"", ""));
                    //Nullbuchungen werden nicht berücksichtigt
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    // The date is parsed in the current culture and rebuilt as a two-digit day,
                    // two-digit month and the year, so 2017-03-05 becomes "05.03.2017"; the
                    // Convert.ToDateTime and DateTime.Parse calls that follow read it back, which
                    // needs a culture that accepts that layout.
                    string datum_jahr_monat = Row[13].Replace("\"", "");
                    Int64 zt_jahr = System.DateTime.Parse(datum_jahr_monat).Year;
                    string zt_monat = System.DateTime.Parse(datum_jahr_monat).Month.ToString();
                    if (zt_monat.Length == 1) { zt_monat = "0" + zt_monat; }
                    string zt_tag = System.DateTime.Parse(datum_jahr_monat).Day.ToString();
                    if (zt_tag.Length == 1) { zt_tag = "0" + zt_tag; }
                    buchung.BELEGDATUM              = zt_tag + "." + zt_monat + "." + zt_jahr;
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BELEGNR                 = Row[17].Replace("\"", "");
                    // The booking date comes from BuchungsMonat for the document month, and the
                    // calendar month and year are read back from that date's short-date string.
                    buchung.WjMonat                 = System.DateTime.Parse(buchung.BELEGDATUM).Month;
                    buchung.BUCHUNGSDATUMTAG        = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();   //Da die Debitoren im Wirtschaftsjahr (z.B. von Februar bis Januar 2017) angegeben sind, muss der Stichtag auf 31.01.2017 (WjMonatsEnde) zurückgesetzt werden.
                    buchung.KaldenderJahrMonat      = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr       = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    // Semicolons are removed from the text so it cannot contain the field
                    // separator used when the exports are read.
                    buchung.Buchungssatznummer      = Row[0].Replace("\"", "");
                    buchung.BUCHUNGSTEXT            = Row[18].Replace("\"", "").Replace(";", "");
                    buchung.SortNumber              = buchung.BELEGNR;  //Wird für Sortierung der Buchungen benötigt.

                    // Both old accounts must now parse as whole numbers; if one does not, the
                    // exception fires before Add, so the booking is not imported and the row goes
                    // to ErrorResult.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto),faktoren);
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    #endregion Import
                }
                catch (Exception ex)
                {
                    // ErrorResult gets the exception and the 1-based row number; "OK" moves on to
                    // the next row, and any other answer ends this file's import and skips
                    // Rows.Clear, while bookings already added stay in ListeBuchung.
                    if (buchung.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            Rows.Clear();
        }

        /// <summary>
        /// Turns each row of the cash export into one Buchung. Column 6 selects one of two cash
        /// accounts, and columns 11 to 14 select the revenue offset account and tax key. The amount
        /// is in column 1, the date in column 7 and the text in column 8, and the document number
        /// is made up from the row counter.
        /// </summary>
        private void BuchungenVkKasse(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> Rows = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int count  = default(int);
            foreach (string[] Row in Rows)
            {
                count++;
                Buchung buchung           = new Buchung();
                Unterkonto unterkonto     = new Unterkonto();
                try
                {
                    #region Import

                    buchung.MANDANT      = faktoren.Mandant_Nummer_Neu;
                    buchung.BUCHUNGSKREIS = 0;
                    ulong _8300 = 0;
                    ulong _8400 = 0;
                    ulong _8100 = 0;
                    ulong _a1 = 0;
                    ulong _a2 = 0;
                    // SKR 3 uses cash accounts 1000 and 1001 with revenue accounts 8400, 8300 and
                    // 8100; SKR 4 uses 1600 and 1601 with 4400, 4300 and 4100. Any other chart
                    // stops at the first row, as in the ek reader.
                    if (faktoren.Skr_Alt == "3")
                    {
                        _8400 = 8400;
                        _8300 = 8300;
                        _8100 = 8100;
                        _a1 = 1000;
                        _a2 = 1001;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        _8400 = 4400;
                        _8300 = 4300;
                        _8100 = 4100;
                        _a1 = 1600;
                        _a2 = 1601;
                    }
                    else
                    {
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        break;
                    }

                    // A value of "1" picks the first cash account and "2" the second; any other
                    // value leaves AltKonto as the new Buchung holds it.
                    if (Row[6].Replace("\"", "") == "1")
                    {
                        buchung.AltKonto = _a1.ToString();
                    }
                    else if (Row[6].Replace("\"", "") == "2")
                    {
                        buchung.AltKonto = _a2.ToString();
                    }

                    double x;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        buchung.AltKonto = x.ToString();
                    }
                    #region SkipKonto_Check
                    bool Check = false;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (Check) { continue; }
                    #endregion SkipKonto_Check


                    buchung.KONTO        = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    // The first non-zero column among 11 to 14 sets the offset account: column 11
                    // gives the 100 account with key "1", columns 12 and 14 the 400 account with
                    // key "3", and column 13 the 300 account with key "2". All zeros fall back to
                    // the 100 account with key "1".
                    if (Convert.ToDouble(Row[11].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "1";
                    }
                    else if (Convert.ToDouble(Row[12].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "3";
                    }
                    else if (Convert.ToDouble(Row[13].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8300.ToString();
                        buchung.BUCHSTEUERSL = "2";
                    }
                    else if (Convert.ToDouble(Row[14].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "3";
                    }
                    else
                    {
                        buchung.AltGegenkonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "1";
                    }
                    if (Double.TryParse(buchung.AltGegenkonto, out x))
                    {
                        buchung.AltGegenkonto = x.ToString();
                    }
                    buchung.GEGENKONTO    = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    buchung.BETRAG                  = Convert.ToDouble(Row[1].Replace("\"", ""));
                    //Nullbuchungen werden nicht berücksichtigt
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    string datum_jahr_monat = Row[7].Replace("\"", "");
                    Int64 zt_jahr = System.DateTime.Parse(datum_jahr_monat).Year;
                    string zt_monat = System.DateTime.Parse(datum_jahr_monat).Month.ToString();
                    if (zt_monat.Length == 1) { zt_monat = "0" + zt_monat; }
                    string zt_tag = System.DateTime.Parse(datum_jahr_monat).Day.ToString();
                    if (zt_tag.Length == 1) { zt_tag = "0" + zt_tag; }
                    buchung.BELEGDATUM              = zt_tag + "." + zt_monat + "." + zt_jahr;
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    // The export gives no document number here, so the 1-based row counter is
                    // used; the third row becomes "Kassenbuchung3", which stays unique within the
                    // file because skipped rows still count.
                    buchung.BELEGNR                 = "Kassenbuchung" + count;
                    buchung.WjMonat                 = System.DateTime.Parse(buchung.BELEGDATUM).Month;
                    buchung.BUCHUNGSDATUMTAG        = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();   //Da die Debitoren im Wirtschaftsjahr (z.B. von Februar bis Januar 2017) angegeben sind, muss der Stichtag auf 31.01.2017 (WjMonatsEnde) zurückgesetzt werden.
                    buchung.KaldenderJahrMonat      = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr       = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.Buchungssatznummer      = Row[0].Replace("\"", "");
                    buchung.BUCHUNGSTEXT            = Row[8].Replace("\"", "").Replace(";", "");
                    buchung.SortNumber              = buchung.BELEGNR;  //Wird für Sortierung der Buchungen benötigt.

                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto),faktoren);
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    #endregion Import
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            Rows.Clear();
        }

        /// <summary>
        /// Turns each row of the sales invoice export into one Buchung. The account in column 6 is
        /// taken directly, and the revenue offset account is chosen by columns 10 to 13, with the
        /// same accounts and keys as the cash reader. The amount is in column 1, the date in column
        /// 16, the document number in column 20 and the text in column 8. Every imported row also
        /// gives a debtor master record.
        /// </summary>
        private void BuchungenVkRechnungen (string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> ListeBuchung = new List<Buchung>();
            // Receives one record per accepted row, so an account that occurs on several invoices
            // appears several times until the grouping at the end.
            List<Personenkonto> ListeStammDebitoren = new List<Personenkonto>();
            
            List<string[]> Rows                     = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int count = default(int);
            foreach (string[] Row in Rows)
            {
                count++;
                Buchung buchung             = new Buchung();
                Personenkonto personenkonto = new Personenkonto();
                Unterkonto unterkonto       = new Unterkonto();
                
                try
                {
                    #region Import

                    buchung.MANDANT      = faktoren.Mandant_Nummer_Neu;
                    buchung.BUCHUNGSKREIS = 0;
                    ulong _8300 = 0;
                    ulong _8400 = 0;
                    ulong _8100 = 0;
                    if (faktoren.Skr_Alt == "3")
                    {
                        _8400 = 8400;
                        _8300 = 8300;
                        _8100 = 8100;
                    }
                    else if (faktoren.Skr_Alt == "4")
                    {
                        _8400 = 4400;
                        _8300 = 4300;
                        _8100 = 4100;
                    }
                    else
                    {
                        MessageBox.Show("Dieser Kontenrahmen wird von CAO nicht unterstützt!");
                        break;
                    }

                    // Unlike the other two readers, the account here is the customer account from
                    // the export, so it also serves as the old debtor account below.
                    buchung.AltKonto = Row[6].Replace("\"", "");
                    double x;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        buchung.AltKonto = x.ToString();
                    }
                    #region SkipKonto_Check
                    bool Check = false;
                    if (Double.TryParse(buchung.AltKonto, out x))
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        Check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }
                    if (Check) { continue; }
                    #endregion SkipKonto_Check


                    buchung.KONTO        = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    if (Convert.ToDouble(Row[10].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "1";
                    }
                    else if (Convert.ToDouble(Row[11].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "3";
                    }
                    else if (Convert.ToDouble(Row[12].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8300.ToString();
                        buchung.BUCHSTEUERSL = "2";
                    }
                    else if (Convert.ToDouble(Row[13].Replace("\"", "")) != 0)
                    {
                        buchung.AltGegenkonto = _8400.ToString();
                        buchung.BUCHSTEUERSL = "3";
                    }
                    else
                    {
                        buchung.AltGegenkonto = _8100.ToString();
                        buchung.BUCHSTEUERSL = "1";
                    }
                    if (Double.TryParse(buchung.AltGegenkonto, out x))
                    {
                        buchung.AltGegenkonto = x.ToString();
                    }
                    buchung.GEGENKONTO    = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    buchung.BETRAG                  = Convert.ToDouble(Row[1].Replace("\"", ""));
                    //Nullbuchungen werden nicht berücksichtigt
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    string datum_jahr_monat = Row[16].Replace("\"", "");
                    Int64 zt_jahr = System.DateTime.Parse(datum_jahr_monat).Year;
                    string zt_monat = System.DateTime.Parse(datum_jahr_monat).Month.ToString();
                    if (zt_monat.Length == 1) { zt_monat = "0" + zt_monat; }
                    string zt_tag = System.DateTime.Parse(datum_jahr_monat).Day.ToString();
                    if (zt_tag.Length == 1) { zt_tag = "0" + zt_tag; }
                    buchung.BELEGDATUM              = zt_tag + "." + zt_monat + "." + zt_jahr;
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    buchung.BELEGNR                 = Row[20].Replace("\"", "");
                    buchung.WjMonat                 = System.DateTime.Parse(buchung.BELEGDATUM).Month;
                    buchung.BUCHUNGSDATUMTAG        = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();   //Da die Debitoren im Wirtschaftsjahr (z.B. von Februar bis Januar 2017) angegeben sind, muss der Stichtag auf 31.01.2017 (WjMonatsEnde) zurückgesetzt werden.
                    buchung.KaldenderJahrMonat      = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr       = System.DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.Buchungssatznummer      = Row[0].Replace("\"", "");
                    buchung.BUCHUNGSTEXT            = Row[8].Replace("\"", "").Replace(";", "");
                    buchung.SortNumber              = buchung.BELEGNR;  //Wird für Sortierung der Buchungen benötigt.

                    // The booking is added before the debtor range check below, so a row whose
                    // debtor record is rejected still has its booking imported.
                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    // Every debtor record is dated at the start of the financial year, whatever
                    // the invoice date.
                    personenkonto.BUCHUNGSDATUMTAG               = faktoren.Wj_Beginn;
                    personenkonto.MANDANT                        = faktoren.Mandant_Nummer_Neu;
                    personenkonto.AltKonto                       = buchung.AltKonto;
                    // The old debtor account is converted with kontenrahmen_Alt, honouring
                    // faktoren.KrWechselAktiv, then scaled when the multiplier is above 1; for
                    // example 10001 with a multiplier of 10 becomes 100010.
                    personenkonto.KONTO                          = kontenrahmen_Alt.Konverter_Konto_Personenkonten(buchung.AltKonto, faktoren.KrWechselAktiv);
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * (faktoren.Multiplikator_Personenkonten));
                    }
                    // A converted account outside the configured debtor range calls
                    // Error_Multiplizieren: on OK the record goes to the static hint list and the
                    // next row is read. Any other answer returns at once, so none of the debtors
                    // collected so far reach ListeStammDebitoren.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            continue;
                        }
                        return;
                    }
                    // The debtor name and short name both come from column 8, the same column used
                    // as booking text.
                    personenkonto.BEZEICHNUNG                    = Row[8].Replace("\"", "");
                    personenkonto.KURZBEZ                        = Row[8].Replace("\"", "");
                    personenkonto.TypKonto                       = "D";
                    ListeStammDebitoren.Add(personenkonto);

                    #endregion Import
                }
                catch (Exception ex)
                {
                    if (buchung.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }
            try
            {
                // Sorting numerically by account: if a KONTO does not parse, a message is shown
                // and the list keeps the order in which rows were read.
                ListeStammDebitoren = ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO)).ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Debitoren");
            }
            // Groups are formed by KONTO in order of first appearance, and each group yields its
            // first record, so an account found on two invoices becomes one debtor named from the
            // earlier row; the result is appended to any debtors already in the import.
            foreach (var Group in ListeStammDebitoren.GroupBy(position => position.KONTO, position => position, (baseKonto, position) => position))
            {
                thirdPartyProvidersImport.ListeStammDebitoren.Add(Group.First());
            }

            
        }

        #endregion private
    }
}
