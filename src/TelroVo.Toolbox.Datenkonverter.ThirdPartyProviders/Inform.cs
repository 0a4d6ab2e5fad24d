/*
 * Turns an export of tab-separated text files, whose columns are described in index.xml, into one
 * company record and the import lists held by ThirdPartyProvidersImport. The host calls CanConvert
 * and SetControls to pick this converter, then MandantenstammAusWirtschaftsjahr to build the
 * company record with its fiscal year. DatenEinlesen runs the conversion. It collects file paths
 * and the account numbers of the monthly balance file, has DatenfelderErmitteln map column names
 * to positions, and then calls Konten, one of the two posting builders, and Saldenliste in that
 * order. Dict_Konten_Einzeln and the three column dictionaries are the state these steps share.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Converts a tax-audit export made of tab-separated text files plus an index.xml, which
    /// describes the columns of each file. It recognises the export, reads company data and the
    /// fiscal year, and fills the import lists for accounts, postings and balances.
    /// </summary>
    class Inform : IThirdPartyProvider
    {
        public bool Automatically { get; set; }
        public string Aufbereitungsart
        {
            // Tells the host that postings are taken over against a clearing account.
            get { return @"Verrechnungskonto"; }
        }
        /// <summary>
        /// Unlike the fixed flags around it, this flag and cbx_Aufbereitung_Enabled have setters,
        /// so the host can change them after creating the converter. They start as false and true.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; } = false;
        /// <summary>
        /// Cost-centre handling is reported as on. This matches Buchungen, which reads the
        /// Kostenstelle column and maps it through Dict_Kost1 of the old chart of accounts.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }
        /// <summary>
        /// Tax-key handling is reported as off. Buchungen copies the tax columns only into free
        /// fields and derives no tax key from them.
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// Fixed-asset accounting is neither offered nor preselected, and no method in this class
        /// reads asset data.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        /// <summary>
        /// The posting, debtor, ledger, creditor and balance-list boxes are all enabled and
        /// checked. These parts start selected and the user may turn them off. DatenEinlesen later
        /// reads the matching Chk_ flags from faktoren to decide which files to use.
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
        /// The company box is checked but disabled, so company data always takes part in the run
        /// and the user cannot untick it.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        /// <summary>
        /// Open-item lists are neither offered nor selected, and no method here reads such a file
        /// from the export.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        /// <summary>
        /// Documents are not prepared for this export. Only the accounting tables described in
        /// index.xml are read.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        /// <summary>
        /// Free fields are reported as used. Buchungen stores the old counter-account, the USt
        /// column and the USt Satz column in BU_FREIESFELD1 to 3.
        /// </summary>
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }
        /// <summary>
        /// Every prefix option is off and both prefix values are 0, so the host offers no prefixing
        /// of debtor or creditor numbers for this export.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// The export text files are read as Windows-1252. Umlauts and the euro sign depend on
        /// this.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// The class has no ToString override, so the default returns the full type name,
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Inform. Callers split that at the
        /// dots and keep the last part, "Inform", as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }
        /// <summary>
        /// The export is recognised only when firma.txt, kontoblattbuchungen.txt, kontenplan.txt
        /// and index.xml are all among the given paths. Names are compared in lower case. An empty
        /// list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names are written in lower case because each file name is lowered before it is
            // compared with them.
            var firma = "firma.txt";
            var kontoblatt = "kontoblattbuchungen.txt";
            var konten = "kontenplan.txt";
            var index = "index.xml";
            // Each flag can only be switched on, so the order of the paths and repeated paths make
            // no difference. All four flags must be set, so which flag a given file sets does not
            // change the result.
            var bInfo_Firma = false;
            var bInfo_Konten = false;
            var bInfo_Buchungen = false;
            var bInfo_Index = false;

            foreach (var item in FremdanbieterInfos)
            {
                // FileInfo is used only to split the file name off the path. The file is not
                // opened here, and the folder part of the path plays no role in the test.
                var fi = new FileInfo(item);
                if (fi.Name.ToLower().Equals(firma)) { bInfo_Firma = true; }
                if (fi.Name.ToLower().Equals(kontoblatt)) { bInfo_Konten = true; }
                if (fi.Name.ToLower().Equals(konten)) { bInfo_Buchungen = true; }
                if (fi.Name.ToLower().Equals(index)) { bInfo_Index = true; }
            }
            // Extra files in the list do not matter. For example, the four required files plus
            // monatsverkehrszahlen.txt still give true, while three of them alone give false.
            return (bInfo_Firma && bInfo_Konten && bInfo_Buchungen && bInfo_Index);
        }
        public List<string> EmbeddedProvider()
        {
            // This single name is what the host offers for the converter, and SetControls matches
            // against this same list.
            return new List<string> { "IN-Form" };
        }
        /// <summary>
        /// Returns true only for the exact, case-sensitive name "IN-Form".
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var bFound = false;
            // A name must equal a list entry exactly, so "in-form", or "IN-Form" with a trailing
            // space, gives false.
            foreach (var i in EmbeddedProvider())
            {
                if (i == ProviderName)
                {
                    bFound = true;
                    break;
                }
            }
            return bFound;
        }

        /// <summary>
        /// Builds the single company record for the selected period folder. It reads company data
        /// from firma.txt, the fiscal year from index.xml, special accounts and account-number
        /// lengths from kontenplan.txt, and a saved company record if one exists. On failure the
        /// record comes back with an empty Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse supplies the manual folder check and the error prompt. The answer to that
            // prompt decides whether the method gives up early.
            var oAnalyse = new Analyse();
            // Every return adds exactly one record to this list, so callers get a list of one
            // entry. On the early exits that entry has an empty Mandantennummer.
            var liMandantenstamm = new List<Mandantenstamm>();
            FileInfo fi;
            var liInfo = new List<string>();

            // This one record is filled step by step by every stage below. Its Result field
            // carries each stage's outcome on to the next check.
            var oMandantenstamm = new Mandantenstamm();
            // Only manual detection checks the folder first. Automatic detection treats the folder
            // as already matched.
            if (ErkennungArt == "manuell")
            {
                // The check receives the record, and its Result is read right after. The outcome
                // of the folder check therefore comes back in that field rather than as a return
                // value.
                oAnalyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, oMandantenstamm);
            }
            else { oMandantenstamm.Result = true; }
            // On the automatic path Result was just set to true, so only a failed manual check can
            // lead into this branch.
            if (!oMandantenstamm.Result)
            {
                // When the check failed and the user confirms the error, an entry with an empty
                // number is returned. Otherwise the method goes on to the length and saved-record
                // steps below, with the company data unread.
                if (oAnalyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    oMandantenstamm.Mandantennummer = string.Empty;
                    liMandantenstamm.Add(oMandantenstamm);
                    return liMandantenstamm;
                }
            }
            else
            {
                var liTempList = new List<string>();
                // The search is recursive, so an index.xml in any subfolder counts toward the
                // limit. The pattern is already lower case, so ToLower leaves it unchanged.
                liTempList = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // More than one index.xml under the folder means several fiscal years. That is
                // refused, because this import handles exactly one year.
                if (liTempList.Count > 1)
                {
                    // Only the message matters here. The answer is turned into text and dropped,
                    // and the method returns whatever the user chooses. The provider name passed
                    // is "Inform", taken from NameDerKlasse.
                    oMandantenstamm.Error_AnzahlJahre_Result(liTempList.Count, NameDerKlasse.Split('.').Last()).ToString();
                    liTempList.Clear();
                    oMandantenstamm.Mandantennummer = string.Empty;
                    // Result false together with an empty number tells the caller that no usable
                    // record was built. The same pair appears on the other early exits.
                    oMandantenstamm.Result = false;
                    liMandantenstamm.Add(oMandantenstamm);
                    return liMandantenstamm;
                }

                // Errors while reading firma.txt, such as a data row with fewer than eleven
                // fields, show a message. The method then goes on to the fiscal year with whatever
                // company fields were set so far.
                try
                {
                    // Every firma.txt under the folder is read in turn. With several copies, the
                    // last one enumerated decides the company data, because each overwrites the
                    // same record.
                    foreach (var item in Directory.EnumerateFiles(PathZeitraum, "firma.txt".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(item);
                        var filename = fi.Name.ToLower();
                        // The whole file is read at once with the Windows-1252 encoding held in
                        // encoding, so names with umlauts arrive intact before they are split.
                        liInfo = File.ReadAllLines(fi.FullName, encoding).ToList();
                        // Only the first data row, after the header line, fills the company data.
                        // Any later rows are read but ignored.
                        for (var i = 1; i < liInfo.Count; i++)
                        {
                            // Since i starts at 1, this test is true only when i equals 1, which
                            // is the first data row.
                            if (i <= 1)
                            {
                                // Fields are split at tabs with no quote handling, so a tab inside
                                // a quoted value also splits. After splitting, each field has its
                                // double quotes removed.
                                var Info = liInfo[i].Split('\t');
                                // Field order in firma.txt: name lines 1 to 3, street, postcode
                                // and town, country, phone, fax, VAT ID, tax number, currency. An
                                // index past the end throws, and the catch below shows the
                                // message.
                                oMandantenstamm.Kurzbezeichnung = Info[0].Replace("\"", "");
                                // The first name field fills both the short name and Name1, so the
                                // two always start out equal.
                                oMandantenstamm.Name1 = Info[0].Replace("\"", "");
                                oMandantenstamm.Name2 = Info[1].Replace("\"", "");
                                oMandantenstamm.Name3 = Info[2].Replace("\"", "");
                                oMandantenstamm.Strasse = Info[3].Replace("\"", "");
                                // Postcode and town share one field. The part before the first
                                // space becomes the postcode and the rest becomes the town,
                                // so "12345 Musterstadt" gives "12345" and "Musterstadt".
                                var infoTemp1 = Info[4].Replace("\"", "").Split(new[] { ' ' }, 2);
                                // An empty field splits into a single empty part. That gives an
                                // empty postcode and, through the length test on the next line, an
                                // empty town.
                                oMandantenstamm.Plz = infoTemp1[0];
                                oMandantenstamm.Ort = infoTemp1.Length > 1 ? infoTemp1[1] : string.Empty;
                                oMandantenstamm.EuLand = Info[5].Replace("\"", "");
                                oMandantenstamm.Telefon1 = Info[6].Replace("\"", "");
                                oMandantenstamm.Fax = Info[7].Replace("\"", "");
                                oMandantenstamm.UstID = Info[8].Replace("\"", "");
                                // Slashes are removed from the tax number, so "12/345/67890"
                                // becomes "1234567890".
                                oMandantenstamm.SteuerNummer = Info[9].Replace("\"", "").Replace("/", "");
                                // The euro sign is stored as the code "EUR".
                                oMandantenstamm.Hauswaehrung = Info[10].Replace("\"", "").Replace("€", "EUR");
                                // This folder path does not last: the index.xml step below
                                // overwrites PathOriginalFibu with the folder of index.xml
                                // whenever that file exists.
                                oMandantenstamm.PathOriginalFibu = fi.DirectoryName;
                                // Provider gets "Inform", the last dot-separated part of the type
                                // name.
                                oMandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                oMandantenstamm.Result = true;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // The message uses the information icon, and the method carries on. The
                    // fiscal-year step runs even when the company data is incomplete.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // Any failure while reading the fiscal year lands in the catch below with a
                // message. This includes a missing "K" period or a date string that is too short.
                // The Wj fields may then be left unset or only partly set.
                try
                {
                    // More than one index.xml already caused a return above, so this loop runs
                    // once or not at all. With no index.xml, the fiscal-year fields stay empty and
                    // no message appears.
                    foreach (var item in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        //TimeStamp
                        var liDatum = new List<string>();
                        fi = new FileInfo(item);
                        // PathOriginalFibu now points at the folder of index.xml and replaces the
                        // firma.txt folder set earlier.
                        oMandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        // The file is loaded twice. This first load only collects the URL names
                        // and swallows its own errors. The second load below is outside that
                        // guard, so a broken file reaches the outer catch and shows a message.
                        var Source = new XmlDocument();

                        try
                        {
                            Source.Load(fi.FullName);
                            // GetElementsByTagName finds URL elements at any depth. Every URL in
                            // the document is therefore collected, not only those inside Media
                            // tables.
                            var nl = Source.DocumentElement.GetElementsByTagName("URL");
                            for (var i2 = 0; i2 <= nl.Count - 1; i2++)
                            {
                                // InnerXml returns the element content as markup. For a plain file
                                // name such as "kontenplan.txt", that is just the name.
                                liDatum.Add(nl[i2].InnerXml);
                            }
                            // The table file names are sorted, so the periods below are collected
                            // in file-name order.
                            liDatum = (from q in liDatum orderby q select q).ToList();
                        }
                        catch (Exception) { }

                        // liZeitraeume gathers one Zeitraum per matched table. Each holds the file
                        // name and the From and To texts as written in index.xml.
                        var oZeitraum = new Zeitraum();
                        var liZeitraeume = new List<Zeitraum>();
                        var Source2 = new XmlDocument();
                        Source2.Load(fi.FullName);
                        // The XPath //Media//Table selects every Table element at any depth below
                        // any Media element, so nested media groups are included.
                        var nodes = Source2.DocumentElement.SelectNodes(("//Media//" + "Table"));


                        try
                        {
                            // Each collected name is compared with every table. If the same name
                            // occurs in more than one URL element, its table is matched more than
                            // once and yields more than one period.
                            for (var i = 0; i < liDatum.Count; i++)
                            {
                                foreach (XmlNode item2 in nodes)
                                {
                                    // Each table is matched to its file name through its URL
                                    // element.
                                    if ((item2.SelectSingleNode("URL").InnerText ?? "") == (liDatum[i] ?? ""))
                                    {
                                        // If a table has no Validity element, nodeDS is null.
                                        // Reading its ChildNodes then throws, and the catch just
                                        // below skips that table without a message.
                                        XmlNode nodeDS = item2.SelectSingleNode("Validity");
                                        try
                                        {
                                            // A child without a From or a To element makes
                                            // InnerText throw. The catch then moves to the next
                                            // child instead of adding a half-filled period.
                                            foreach (XmlNode nodeBestandteilDS in nodeDS.ChildNodes)
                                            {
                                                oZeitraum = new Zeitraum();
                                                oZeitraum.Datei = liDatum[i];
                                                try
                                                {
                                                    oZeitraum.Anfang = nodeBestandteilDS.SelectSingleNode("From").InnerText;
                                                    oZeitraum.Ende = nodeBestandteilDS.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception) { continue; }
                                                liZeitraeume.Add(oZeitraum);
                                                // Only the first validity entry that has both From
                                                // and To is taken for each table.
                                                break;
                                            }
                                        }
                                        catch (Exception) { }
                                    }
                                }
                            }
                        }
                        catch (Exception) { }

                        var liZeitraumBuchungen = new List<string>();
                        foreach (var itemZeitraum in liZeitraeume)
                        {
                            // The fiscal year comes from the first period whose file name contains
                            // a capital "K". If none does, the index access below throws, and the
                            // outer catch shows the message.
                            if (itemZeitraum.Datei.Contains("K"))
                            {
                                // Start and end are joined with a semicolon and split again below.
                                // For example, From "01.01.2023" and To "31.12.2023" give
                                // "01.01.2023;31.12.2023".
                                liZeitraumBuchungen.Add(itemZeitraum.Anfang + ";" + itemZeitraum.Ende);
                                break;
                            }
                        }
                        // sZeitraum[0] holds the start date and sZeitraum[1] the end date, both
                        // exactly as written in index.xml.
                        var sZeitraum = liZeitraumBuchungen[0].Split(';');
                        // TryParseExact accepts the string if any one of these formats matches the
                        // whole text. A text with extra characters, such as a trailing space,
                        // matches none and goes to the yyyyMMdd branch.
                        var formate = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        // With the de-DE culture, "/" stands for "." in these formats, so
                        // "01.01.2023" parses, and day, month and year are then cut at positions
                        // 0, 3 and 6.
                        if (DateTime.TryParseExact(sZeitraum[0], formate, new System.Globalization.CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out var dt))
                        {
                            // The cuts assume a two-digit day and month. For example, "01.07.2023"
                            // gives day "01", month "07" and year "2023".
                            oMandantenstamm.WjBeginn = sZeitraum[0];
                            oMandantenstamm.WjBeginnTag = sZeitraum[0].Substring(0, 2);
                            oMandantenstamm.WjBeginnMonat = sZeitraum[0].Substring(3, 2);
                            oMandantenstamm.WjBeginnJahr = sZeitraum[0].Substring(6, 4);
                            // Jahr follows the start year. A fiscal year from 01.07.2023 to
                            // 30.06.2024 therefore gets Jahr "2023".
                            oMandantenstamm.Jahr = oMandantenstamm.WjBeginnJahr;
                            // Only the start date was checked with TryParseExact. The end date is
                            // cut at the same positions without a check, so an end string shorter
                            // than ten characters throws into the catch below.
                            oMandantenstamm.WjEnde = sZeitraum[1];
                            oMandantenstamm.WjEndeTag = sZeitraum[1].Substring(0, 2);
                            oMandantenstamm.WjEndeMonat = sZeitraum[1].Substring(3, 2);
                            oMandantenstamm.WjEndeJahr = sZeitraum[1].Substring(6, 4);
                        }
                        else
                        {
                            // A date that none of the formats accepts is read as yyyyMMdd. For
                            // example, "20230101" gives day "01", month "01", year "2023" and
                            // "01.01.2023".
                            oMandantenstamm.WjBeginnTag = sZeitraum[0].Substring(6, 2);
                            oMandantenstamm.WjBeginnMonat = sZeitraum[0].Substring(4, 2);
                            oMandantenstamm.WjBeginnJahr = sZeitraum[0].Substring(0, 4);
                            oMandantenstamm.Jahr = oMandantenstamm.WjBeginnJahr;
                            // Both branches leave WjBeginn and WjEnde in the same dotted
                            // day.month.year form, so later code sees one layout whichever way the
                            // date was written.
                            oMandantenstamm.WjBeginn = oMandantenstamm.WjBeginnTag + "." + oMandantenstamm.WjBeginnMonat + "." + oMandantenstamm.WjBeginnJahr;
                            oMandantenstamm.WjEndeTag = sZeitraum[1].Substring(6, 2);
                            oMandantenstamm.WjEndeMonat = sZeitraum[1].Substring(4, 2);
                            oMandantenstamm.WjEndeJahr = sZeitraum[1].Substring(0, 4);
                            oMandantenstamm.WjEnde = oMandantenstamm.WjEndeTag + "." + oMandantenstamm.WjEndeMonat + "." + oMandantenstamm.WjEndeJahr;
                        }
                    }
                }
                catch (Exception e)
                {
                    // After this message the method continues with the account-length step, so a
                    // missing fiscal year does not stop the record from being returned.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // Unlike the two steps above, this block swallows its errors without a message. A
                // failure anywhere inside skips the rest of the block, including Personen_Laengen
                // and its early return.
                try
                {
                    var liTempListe = new List<string>();
                    var liFile = new List<string>();
                    var liLaengenPersonenkonto = new List<int>();
                    var liLaengenDebitoren = new List<int>();
                    var liLaengenKreditoren = new List<int>();

                    // Only the first kontenplan.txt found is read, even when the folder holds
                    // several.
                    liTempListe = Directory.EnumerateFiles(PathZeitraum, "kontenplan.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (liTempListe.Count > 0)
                    {
                        // The searches below match names in column 1 and take the number from
                        // column 0. Both columns are read from each line after splitting at tabs.
                        var intAltKontoCol = 1;
                        var intTxtCol = 0;
                        // Each special account starts empty. It keeps that value when no name in
                        // the chart starts with its search text.
                        var strBankkonto = string.Empty;
                        var strDebitorenkonto = string.Empty;
                        var strDebitorenkontoBuch = string.Empty;
                        var strKassekonto = string.Empty;
                        var strSaldenvortrag = string.Empty;
                        var strHerkunftEdv = string.Empty;
                        var strKreditorenkonto = string.Empty;

                        // liFile is declared outside this if. When no chart file exists, it stays
                        // empty and the length loop further down does nothing.
                        liFile = File.ReadAllLines(liTempListe[0], encoding).ToList();
                        // The account list is searched for accounts by the start of their name,
                        // and the first match wins. Convert.ToInt64 removes leading zeros, so
                        // "0001200" becomes "1200". A non-numeric number throws and ends this
                        // whole block.
                        for (var y = 1; y < liFile.Count; y++) //y = 1 wegen Info jeweils in 1. Zeile
                        {
                            // Each line is split again for every test. A line without a second
                            // column makes ElementAt throw, which ends the whole block through the
                            // silent catch.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                strBankkonto = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strBankkonto = Convert.ToString(Convert.ToInt64(strBankkonto));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // Matching is by prefix after lower-casing, so "Forderungen aus
                            // Lieferungen" matches. A name with a leading space does not, because
                            // nothing trims it.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                strDebitorenkonto = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strDebitorenkonto = Convert.ToString(Convert.ToInt64(strDebitorenkonto));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // The first name starting with "geldtransit" fills
                            // strDebitorenkontoBuch, which is handed to SkrParameter as the third
                            // account.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                strDebitorenkontoBuch = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strDebitorenkontoBuch = Convert.ToString(Convert.ToInt64(strDebitorenkontoBuch));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // Because the test is only a prefix, names such as "Kassenbestand" or
                            // "Kasse 2" also match. Whichever line comes first in the file wins.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                strKassekonto = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strKassekonto = Convert.ToString(Convert.ToInt64(strKassekonto));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // The first account whose name starts with "edv" fills strHerkunftEdv,
                            // which is handed to SkrParameter as the fifth account.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                strHerkunftEdv = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strHerkunftEdv = Convert.ToString(Convert.ToInt64(strHerkunftEdv));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // This prefix contains "ä", so it only matches when the file was
                            // decoded as Windows-1252. ToLower turns "Ä" into "ä" and leaves "ä"
                            // unchanged.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                strSaldenvortrag = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strSaldenvortrag = Convert.ToString(Convert.ToInt64(strSaldenvortrag));
                                break;
                            }
                        }
                        for (var y = 1; y < liFile.Count; y++)
                        {
                            // The creditor search uses the prefix "verbindlichkeiten aus" and
                            // fills strKreditorenkonto, which is the last account handed to
                            // SkrParameter.
                            if (liFile[y].Split('\t').ElementAt(intAltKontoCol).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                strKreditorenkonto = liFile[y].Split('\t').ElementAt(intTxtCol).Replace("\"", string.Empty);
                                strKreditorenkonto = Convert.ToString(Convert.ToInt64(strKreditorenkonto));
                                break;
                            }
                        }
                        // The special accounts found are handed over together. A name that was not
                        // found is passed as an empty string.
                        oMandantenstamm.SkrParameter(oMandantenstamm, strBankkonto, strDebitorenkonto, strDebitorenkontoBuch, strKassekonto, strHerkunftEdv, strSaldenvortrag, strKreditorenkonto);
                    }
                    //Kontenplan
                    if (liFile.Count > 0)
                    {
                        foreach (var item in liFile)
                        {
                            // The lengths are measured after leading zeros are removed, for
                            // example "01200" has length 4. They come from column 2, which marks
                            // debtors and creditors.
                            var konto = item.Split('\t').ElementAt(0).Replace("\"", string.Empty); // KTNR
                            // Text that is not a number keeps its raw length. For example, an
                            // account "D100" counts as 4 characters.
                            if (double.TryParse(konto, out var result)) { konto = result.ToString(); }
                            // The third column must equal "debitoren" or "kreditoren" exactly,
                            // after lower-casing and quote removal. Any other value, such as a
                            // ledger account, adds no length.
                            if ((item.Split('\t').ElementAt(2).Replace("\"", string.Empty).ToLower() == "debitoren"))
                            {
                                liLaengenDebitoren.Add(konto.Length);
                                // Every debtor and creditor length also goes into the combined
                                // personal-account list, so that list holds the lengths of both
                                // groups.
                                liLaengenPersonenkonto.Add(konto.Length);
                            }
                            else if ((item.Split('\t').ElementAt(2).Replace("\"", string.Empty).ToLower() == "kreditoren"))
                            {
                                liLaengenKreditoren.Add(konto.Length);
                                liLaengenPersonenkonto.Add(konto.Length);
                            }
                        }
                    }
                    // This works out the personal-account lengths from the lengths collected. If
                    // it sets Result to false, the record is returned at once without the length
                    // markers below.
                    oMandantenstamm.Personen_Laengen(oMandantenstamm, liLaengenDebitoren, liLaengenKreditoren, liLaengenPersonenkonto);

                    if (!oMandantenstamm.Result)
                    {
                        // The empty number marks the record as unusable for the caller, as on the
                        // other early exits.
                        oMandantenstamm.Mandantennummer = string.Empty;
                        liMandantenstamm.Add(oMandantenstamm);
                        return liMandantenstamm;
                    }
                    // These lists are local and no longer needed after the lengths have been
                    // handed over.
                    liLaengenDebitoren.Clear();
                    liLaengenKreditoren.Clear();
                    liLaengenPersonenkonto.Clear();
                    liTempListe.Clear();
                    liFile.Clear();
                }
                catch (Exception) { }
            }
            //Längen und Stellen kommen per se

            if (!string.IsNullOrEmpty(oMandantenstamm.LaengeSachkonten))
            {
                // The marker is set only when a ledger-account length is present. An empty length
                // leaves Art_Laenge_Sachkonten as it was.
                oMandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }

            if (!string.IsNullOrEmpty(oMandantenstamm.LaengePersonenkonten))
            {
                // The same rule applies to personal accounts. Their length may come from
                // Personen_Laengen above, or stay empty if the chart block failed.
                oMandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }

            // A company file saved before under the folder takes precedence through
            // MandantenstammGespeichert.
            var liExistingSteuerschlüsselMandanten = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            // Every dtb_mandant2.csv under the folder is passed on together. Combining several
            // files is left to MandantenstammGespeichert.
            if (liExistingSteuerschlüsselMandanten.Count > 0)
            {
                oMandantenstamm.MandantenstammGespeichert(oMandantenstamm, liExistingSteuerschlüsselMandanten);
            }
            // This last return is also reached when a manual check failed and the user did not
            // answer OK. In that case the record lacks company data.
            liMandantenstamm.Add(oMandantenstamm);
            return liMandantenstamm;
        }

        /// <summary>
        /// Reads the export under the import path and converts it in a fixed order: column layout,
        /// chart of accounts, postings or monthly postings, then balances. Which files are used
        /// depends on the options in faktoren.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            // An empty path means the file was not found or its option is off. Each later step
            // checks for that before it runs.
            string konten = string.Empty;
            string buchungen = string.Empty;
            string saldenliste = string.Empty;
            Dict_Konten_Einzeln.Clear();

            // The first pass only records paths, according to the options chosen. The balance list
            // is the one file read here, so that its account numbers are known before the chart of
            // accounts is converted.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                // When a name occurs in several subfolders, the path of the last one enumerated is
                // kept. The balance-list keys, however, are read from every copy and merged.
                fi = new FileInfo(item);
                var filename = fi.Name.ToLower();

                if (filename.Equals("kontenplan.txt"))
                {
                    // The chart of accounts is needed for debtors, creditors and ledger accounts
                    // alike, so any one of the three options is enough to record it.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten) { konten = fi.FullName; }
                }
                else if (filename.Equals("kontoblattbuchungen.txt"))
                {
                    if (faktoren.Chk_Buchungen) { buchungen = fi.FullName; }
                }
                else if (filename.Equals("monatsverkehrszahlen.txt"))
                {
                    // Without this option the balance list is neither read for keys nor converted.
                    // The missing-list message below then appears even though the file exists.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        saldenliste = fi.FullName;
                        var liFile = new List<string>();
                        try
                        {
                            liFile = File.ReadAllLines(saldenliste, encoding).ToList();
                            // Line 0 holds the column names and is skipped.
                            for (var y = 1; y < liFile.Count; y++)//y=1 da Info in die erste Zeile
                            {
                                var strKonto = "";
                                string[] strFields;

                                try
                                {
                                    // Each line is first parsed with quoted fields. If the quoting
                                    // is malformed and the parser throws, the line is parsed again
                                    // with quotes treated as plain text.
                                    var reader = new StringReader(liFile[y]);
                                    // TextFieldParser reads the single line from the string reader
                                    // and splits it at tabs. This first attempt honours double
                                    // quotes around fields.
                                    var parser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new[] { "\t" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = true
                                    };
                                    strFields = parser.ReadFields();
                                    // Parser and reader are disposed by hand right after the
                                    // single read, so each line gets fresh ones.
                                    parser.Dispose();
                                    reader.Dispose();
                                    reader = null;
                                }
                                catch (Exception)
                                {
                                    // With HasFieldsEnclosedInQuotes off, quote characters stay
                                    // inside the fields. They are stripped from the account field
                                    // further down.
                                    var reader = new StringReader(liFile[y]);
                                    var parser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new[] { "\t" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = false
                                    };
                                    strFields = parser.ReadFields();
                                    parser.Dispose();
                                    reader.Dispose();
                                    reader = null;
                                }

                                // Convert.ToInt64 removes leading zeros, for example "0001200"
                                // becomes "1200". A non-numeric account number throws, and the
                                // outer catch stops reading the rest of the balance list.
                                strKonto = Convert.ToInt64(strFields[0].Replace("\"", "")).ToString();

                                // Only the keys matter. The value 0 is never changed or read in
                                // this class.
                                if (!Dict_Konten_Einzeln.ContainsKey(strKonto))
                                {
                                    Dict_Konten_Einzeln.Add(strKonto, 0);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // An error stops reading at that line. The keys gathered before it
                            // stay in Dict_Konten_Einzeln and still limit which accounts Konten
                            // takes over.
                            MessageBox.Show(e.Message, "Hinweis Import Saldenlisten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
            }

            // This must run before Konten, Buchungen, Buchungen_Saldenliste and Saldenliste. Those
            // methods find every column through the dictionaries filled here, and a missing column
            // name makes them skip the field or the whole row. The file loop above must also
            // finish before Konten, because it fills Dict_Konten_Einzeln.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(konten))
            {
                // Konten runs only when the chart path was recorded, which needs both the file and
                // one of the account options.
                Konten(konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Mode 0 converts individual postings from the account-sheet file. Mode 1 builds
            // monthly postings from the balance list instead. Any other value creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(buchungen))
                {
                    // Individual postings need both mode 0 and a recorded account-sheet path.
                    // Without the Chk_Buchungen option this call is skipped.
                    Buchungen(buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(saldenliste))
                {
                    // Buchungen_Saldenliste reads the monthly file again and builds bookings per
                    // account and month instead of per document.
                    Buchungen_Saldenliste(saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // The balance list is always converted when present, whatever the posting mode.
            // Without it, the user is told it is missing, and the earlier steps still run.
            if (!string.IsNullOrEmpty(saldenliste))
            {
                // Saldenliste runs after the posting step. In mode 0, its opening-balance postings
                // are therefore appended after the account-sheet postings in ListeBuchung.
                Saldenliste(saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // The message only informs the user. The method ends here without any balance
                // records.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        #region DatenfelderErmitteln
        /// <summary>
        /// Reads the column names of the chart of accounts, the account sheet and the balance list
        /// from the first index.xml. A broken or missing index.xml leaves the dictionaries empty
        /// and shows a message, so the later steps then find no columns.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The dictionaries are rebuilt on every run, so columns from an earlier import never
            // carry over. Each value is the field's position in the index.xml column list.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            var strSearchpattern_Fibu = "index.xml";
            var liIndex = new List<string>();

            // The search is recursive, and its order decides which index.xml counts as the first.
            liIndex = Directory.EnumerateFiles(faktoren.Path_Import, strSearchpattern_Fibu.ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            // When no index.xml exists at all, none of the branches below runs. No message
            // appears, and the dictionaries stay empty.
            if (liIndex.Count > 0)
            {
                // erst prüfen, ob index.xml überhaupt vollständig und ordentlich ist
                try
                {
                    // Only the first index.xml found is used. DirectoryInfo is used only to get
                    // the full path of that file.
                    var fi = new DirectoryInfo(liIndex.First());

                    // Path.Combine with one argument returns it unchanged, so this simply tests
                    // that the found path is an existing file.
                    if (File.Exists(Path.Combine(fi.FullName)))
                    {
                        var Source = new XmlDocument();
                        try
                        {
                            // A load error jumps straight to the catch below while all three
                            // dictionaries are still empty. A table without a URL element throws
                            // later and leaves whatever was filled before it.
                            Source.Load(Path.Combine(fi.FullName));
                            XmlNode node;

                            // Each Table is tested against all three file names. In practice a
                            // table fills one dictionary, the one whose file name its URL names.
                            foreach (XmlNode item in Source.DocumentElement.SelectNodes(("//Media//" + "Table")))
                            {
                                //Kontenplan
                                if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kontenplan.txt"))
                                {
                                    // VariableLength holds the column list. A table without it
                                    // makes ChildNodes throw, and the catch continues with the
                                    // next table.
                                    node = item.SelectSingleNode("VariableLength");
                                    try
                                    {
                                        // i counts named columns from 0, so the first listed
                                        // column maps to index 0 of a split row.
                                        var i = 0;

                                        foreach (XmlNode subitem in node.ChildNodes)
                                        {
                                            // Datenfeld serves only as a holder for the name taken
                                            // from the Name element.
                                            var datenfeld = new Datenfeld();
                                            try
                                            {
                                                datenfeld.Feld = subitem.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception) { continue; }

                                            // If a name occurs twice, the first position is kept
                                            // and the later column cannot be reached by name.
                                            if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, i);
                                            }
                                            // The position goes up for every column that has a
                                            // name, duplicates included, so the indexes stay in
                                            // step with the file columns. A child without a Name
                                            // element does not move the position.
                                            i++;
                                        }
                                    }
                                    catch (Exception) { continue; }
                                }
                                //Kontoblatt
                                if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kontoblattbuchungen.txt"))
                                {
                                    // The account-sheet columns are collected the same way.
                                    // Buchungen looks them up by names such as Konto, Gkto, Datum,
                                    // Soll and Haben.
                                    node = item.SelectSingleNode("VariableLength");
                                    try
                                    {
                                        var i = 0;

                                        foreach (XmlNode subitem in node.ChildNodes)
                                        {
                                            var datenfeld = new Datenfeld();
                                            try
                                            {
                                                datenfeld.Feld = subitem.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception) { continue; }

                                            // Duplicate names keep their first position, as for
                                            // the chart of accounts.
                                            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                            }
                                            i++;
                                        }
                                    }
                                    catch (Exception) { continue; }
                                }
                                //Saldenliste
                                if ((item.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("monatsverkehrszahlen.txt"))
                                {
                                    // The test for the monthly file uses Contains, so a URL such
                                    // as "daten/monatsverkehrszahlen.txt" also matches. The tests
                                    // for the other two files need an exact name.
                                    node = item.SelectSingleNode("VariableLength");
                                    try
                                    {
                                        var i = 0;

                                        foreach (XmlNode subitem in node.ChildNodes)
                                        {
                                            var datenfeld = new Datenfeld();
                                            try
                                            {
                                                datenfeld.Feld = subitem.SelectSingleNode("Name").InnerText;
                                            }
                                            catch (Exception) { continue; }

                                            // Saldenliste and Buchungen_Saldenliste look up names
                                            // such as Kontonummer, Saldovortrag Soll and Monat 01
                                            // Soll in this dictionary.
                                            if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                            {
                                                thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, i);
                                            }
                                            i++;
                                        }
                                    }
                                    catch (Exception) { }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // After this message the method returns normally, and DatenEinlesen
                            // continues with the dictionaries as they are.
                            MessageBox.Show(e.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                    }
                    else { MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "Datenfelder ermitteln", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                    liIndex.Clear();
                }
                catch (Exception)
                { MessageBox.Show("Fehlerhafte index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "Datenfelder ermitteln", MessageBoxButtons.OK, MessageBoxIcon.Error); }
            }
        }
        #endregion

        #region Konten
        /// <summary>
        /// Converts the chart of accounts into general-ledger accounts, sub-accounts, debtors and
        /// creditors for the target system, using the old chart of accounts and the number ranges
        /// in faktoren.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The first row is the header. The zeile counter starts at 1 for the first data row
            // and is what ErrorResult reports.
            var liKonten = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zeile = 0;
            // Skip(1) drops the header row, so zeile counts data rows starting at 1.
            foreach (var items in liKonten.Skip(1))
            {
                zeile++;
                int intColName;
                // All three objects are created for each row. At most one of them, plus possibly
                // the sub-account, ends up in a list.
                var oSachkonto = new Sachkonto();
                var oUnterkonto = new Unterkonto();
                var oPersonenkonto = new Personenkonto();

                try
                {
                    // Master accounts are dated at the fiscal-year start taken from faktoren, and
                    // personal accounts copy that date and the company number.
                    oSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    oSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    oPersonenkonto.BUCHUNGSDATUMTAG = oSachkonto.BUCHUNGSDATUMTAG;
                    oPersonenkonto.MANDANT = oSachkonto.MANDANT;

                    // Without a Kontonummer column, AltKonto keeps its default from Sachkonto, and
                    // the row still goes through the steps below.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out intColName))
                    {
                        // double.TryParse turns "01200" into "1200". A number that does not parse
                        // stays as written.
                        oSachkonto.AltKonto = items[intColName].Replace("\"", ""); // KTNR
                        if (double.TryParse(oSachkonto.AltKonto, out var result)) { oSachkonto.AltKonto = result.ToString(); }
                    }
                    // Only accounts that also appear in the balance list become master data. If
                    // the balance list gave no account numbers in this run, every account is
                    // taken over. The key is compared after double.TryParse has
                    // turned "01200" into "1200", which matches how DatenEinlesen built the key
                    // with Convert.ToInt64.
                    if (Dict_Konten_Einzeln.Count == 0 || Dict_Konten_Einzeln.ContainsKey(oSachkonto.AltKonto))
                    {
                        // Konverter_Konto_Kontenplan maps the old number to the new chart.
                        // KrWechselAktiv tells it whether a change of chart of accounts is active.
                        oSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(oSachkonto.AltKonto, faktoren.KrWechselAktiv);
                        // A converted number that is not numeric is rejected. Without a
                        // chart-of-accounts change, it goes onto the hint list for the user. With
                        // a change active, the row is skipped without a hint.
                        if (!double.TryParse(oSachkonto.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                // Abgelehnt marks the account as rejected for the hint list shown
                                // to the user.
                                oSachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(oSachkonto);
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
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontobezeichnung", out intColName))
                        {
                            // The short name and the full name get the same text from the
                            // Kontobezeichnung column.
                            oSachkonto.KURZBEZ = items[intColName].Replace("\"", ""); // KONTEXT
                            oSachkonto.BEZEICHNUNG = oSachkonto.KURZBEZ;
                        }

                        // A dot in the converted number marks a sub-account, for example "1200.5".
                        // The part before the dot becomes the account. A sub-account is built from
                        // the rest, and the account's own name is cleared so the name stays with
                        // the sub-account.
                        var s = oSachkonto.KONTO.Split('.');
                        if (s.Length > 1)
                        {
                            oSachkonto.KONTO = s[0];
                            // Convert.ToInt64 on the new company number throws if that number is
                            // not numeric, which sends the row to ErrorResult.
                            oUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, s[1], oSachkonto.BEZEICHNUNG, s[0]);
                            oSachkonto.KURZBEZ = "";
                            oSachkonto.BEZEICHNUNG = "";
                        }

                        if (double.TryParse(oSachkonto.KONTO, out _))
                        {
                            // The result is not used; only the effect on oSachkonto matters.
                            _ = oSachkonto.Sachkonto_Nummern_Erweitern(oSachkonto, faktoren);
                        }
                        // Accounts are sorted by the old number times the ledger multiplier. Below
                        // the first debtor number gives a general-ledger account. Above the last
                        // general-ledger number and below the first creditor number gives a
                        // debtor. Everything else is a creditor. For example, with multiplier 10,
                        // a debtor range from 100000 and creditors from 700000, account 10001
                        // becomes 100010 and counts as a debtor.
                        if (Convert.ToInt64(oSachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            // TypKonto "S" marks a ledger account, while the branches below use
                            // "D" for debtors and "K" for creditors.
                            oSachkonto.TypKonto = "S";
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(oSachkonto);
                            // A sub-account is only added when UnterkontoSachkontoErmitteln marked
                            // it as "UK". Sub-accounts are kept only under general-ledger
                            // accounts.
                            if (oUnterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(oUnterkonto);
                            }
                        }
                        else
                        if (Convert.ToInt64(oSachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(oSachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            // The personal account takes the old number and converts it with the
                            // personal-account mapping rather than the chart mapping used above.
                            oPersonenkonto.AltKonto = oSachkonto.AltKonto;
                            if (double.TryParse(oPersonenkonto.AltKonto, out var result)) { oPersonenkonto.AltKonto = result.ToString(); }
                            oPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(oPersonenkonto.AltKonto, faktoren.KrWechselAktiv);
                            // Personal accounts are scaled only when the multiplier is above 1.
                            // For example, 12345 × 10 gives 123450. The scaled number must then
                            // fall inside the target range checked below.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Convert.ToInt64 throws on a non-numeric converted number, and
                                // the row then reaches ErrorResult.
                                oPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(oPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            if (Convert.ToInt64(oPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(oPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // An out-of-range personal account is shown to the user. OK puts
                                // it on the hint list and moves to the next row. Any other answer
                                // leaves the method at once, which also skips the sorting at the
                                // end.
                                if (oPersonenkonto.Error_Multiplizieren(@"Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(oPersonenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                            // The names come from oSachkonto. When the converted number contained
                            // a dot, its KURZBEZ was cleared above, so the personal account then
                            // gets an empty name.
                            oPersonenkonto.KURZBEZ = oSachkonto.KURZBEZ;
                            oPersonenkonto.BEZEICHNUNG = oSachkonto.KURZBEZ;
                            oPersonenkonto.TypKonto = "D";
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(oPersonenkonto);
                        }
                        else
                        {
                            // This branch takes every product the two tests above did not catch.
                            // For example, with ledger accounts up to 99999, debtors from 100000
                            // and creditors from 700000, old number 70000 times 10 gives 700000
                            // and lands here.
                            oPersonenkonto.AltKonto = oSachkonto.AltKonto;
                            if (double.TryParse(oPersonenkonto.AltKonto, out var result)) { oPersonenkonto.AltKonto = result.ToString(); }
                            oPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(oPersonenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                oPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(oPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // Creditors are checked against their own range, from
                            // Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren, with both ends
                            // allowed.
                            if (Convert.ToInt64(oPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(oPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (oPersonenkonto.Error_Multiplizieren(@"Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(oPersonenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }

                            oPersonenkonto.KURZBEZ = oSachkonto.KURZBEZ;
                            oPersonenkonto.BEZEICHNUNG = oSachkonto.KURZBEZ;
                            oPersonenkonto.TypKonto = "K";
                            // Only creditors that passed the range check reach the creditor list.
                            // Out-of-range ones went to the hint list or ended the method.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(oPersonenkonto);
                        }
                    }
                }
                catch (Exception e)
                {
                    // ErrorResult gets the exception and the data row number. OK skips only this
                    // row and keeps every account added so far.
                    if (oSachkonto.ErrorResult(e, zeile).ToString() == "OK") { continue; }
                    // Any answer other than OK stops the import of the chart of accounts. The
                    // lists filled so far stay unsorted.
                    return;
                }
            }
            liKonten.Clear();
            // The lists are sorted numerically, not as text, so 900 comes before 1000.
            // Convert.ToInt64 throws here if a non-numeric KONTO got into a list.
            thirdPartyProvidersImport.ListeStammSachkonten = (from k in thirdPartyProvidersImport.ListeStammSachkonten orderby Convert.ToInt64(k.KONTO) select k).ToList();
            // Sub-accounts are sorted by KONTO as well, numerically and not as text.
            thirdPartyProvidersImport.ListeStammUnterkonten = (from k in thirdPartyProvidersImport.ListeStammUnterkonten orderby Convert.ToInt64(k.KONTO) select k).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = (from k in thirdPartyProvidersImport.ListeStammDebitoren orderby Convert.ToInt64(k.KONTO) select k).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = (from k in thirdPartyProvidersImport.ListeStammKreditoren orderby Convert.ToInt64(k.KONTO) select k).ToList();
        }
        #endregion

        #region Buchungen
        /// <summary>
        /// Converts each row of the account sheet into one posting against the clearing account or
        /// a carry-forward account. Skipped, rejected and zero-amount rows produce no posting.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows come back already split at tabs, with quotes still inside the fields. Every
            // access below therefore strips them.
            var liBuchungen = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zeile = 0;
            foreach (var items in liBuchungen.Skip(1))
            {
                zeile++;
                // A fresh Unterkonto is created for each row and handed to Ermitteln_Konto with
                // the old chart and faktoren.
                var oBuchung = new Buchung();
                var oUnterkonto = new Unterkonto();

                try
                {
                    oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without a Konto column every row reaches the continue further down, so no
                    // postings are created at all.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out var intColName))
                    {
                        oBuchung.AltKonto = items[intColName].Replace("\"", ""); // KONTO
                        if (double.TryParse(oBuchung.AltKonto, out var result)) { oBuchung.AltKonto = result.ToString(); }

                        var skip = false;
                        // Numbers are checked in their integer form and other text as it stands,
                        // so letters in an account number do not throw here.
                        if (double.TryParse(oBuchung.AltKonto, out _))
                        {
                            // Numeric account numbers are checked in their integer form, so a skip
                            // entry "1200" also matches "01200".
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(oBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(oBuchung.AltKonto);
                        }
                        // A skipped account drops the row before the counter-account, the date or
                        // the amounts are read.
                        if (skip == true) { continue; }

                        // Ermitteln_Konto sets Abgelehnt for accounts it cannot map. Those rows go
                        // onto the hint list instead of the posting list.
                        oBuchung.KONTO = oBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, oUnterkonto).ToString();
                        if (oBuchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(oBuchung);
                            // Rejected rows stop here, so their dates and amounts are never read
                            // or checked.
                            continue;
                        }
                    }
                    else { continue; }
                    // The counter-account must be numeric. Convert.ToInt64 already drops leading
                    // zeros, so "0004000" becomes "4000".
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gkto", out intColName))
                    {
                        // Convert.ToInt64 throws on a non-numeric counter-account. The catch below
                        // then asks the user through ErrorResult.
                        oBuchung.AltGegenkonto = Convert.ToInt64(items[intColName].Replace("\"", "")).ToString(); // GKTO
                        if (double.TryParse(oBuchung.AltGegenkonto, out var result)) { oBuchung.AltGegenkonto = result.ToString(); }
                        // A counter-account of 0 means the export gives none, so the clearing
                        // account is used. That number is then checked against the skip list like
                        // any other counter-account.
                        if (oBuchung.AltGegenkonto == "0") { oBuchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); }

                        var skip = false;
                        // The clearing-account number put in for a zero counter-account is checked
                        // too. If the clearing account is on the skip list, every posting without
                        // a counter-account is dropped.
                        if (double.TryParse(oBuchung.AltGegenkonto, out _))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(oBuchung.AltGegenkonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(oBuchung.AltGegenkonto);
                        }
                        // A skipped counter-account drops the whole posting, not just the counter
                        // side.
                        if (skip == true) { continue; }

                        // The old counter-account number is kept in a free field. GEGENKONTO
                        // itself is set further down.
                        oBuchung.BU_FREIESFELD1 = oBuchung.AltGegenkonto;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datum", out intColName))
                    {
                        // The date is kept as written in the file and also becomes the posting
                        // date below.
                        oBuchung.BELEGDATUM = items[intColName].Replace("\"", "");
                        // The document date must pass the fiscal-year check before it becomes the
                        // posting date. The fiscal month used here is the calendar month of that
                        // date.
                        oBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(oBuchung.BELEGDATUM), faktoren);
                        // Posting date and document date end up the same. Calendar year and month
                        // come from parsing that text with the current culture.
                        oBuchung.BUCHUNGSDATUMTAG = oBuchung.BELEGDATUM;
                        oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        // For example, a posting dated 15.07.2023 gets WjMonat 7, even in a fiscal
                        // year that starts on 01.07.2023.
                        oBuchung.WjMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out intColName))
                    {
                        // The document number is copied as written, so several rows may share one
                        // number.
                        oBuchung.BELEGNR = items[intColName].Replace("\"", ""); // BELEGNR
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out intColName))
                    {
                        // Semicolons are removed from the posting text.
                        oBuchung.BUCHUNGSTEXT = items[intColName].Replace("\"", "").Replace(";", ""); // BUCHUNGSTEXT
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out intColName))
                    {
                        oBuchung.BetragSoll = Convert.ToDouble(items[intColName].Replace("\"", "")); // SOLL
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out intColName))
                    {
                        oBuchung.BetragHaben = Convert.ToDouble(items[intColName].Replace("\"", "")); // HABEN
                    }
                    // A positive amount is a debit and a negative amount is a credit. For example,
                    // Soll 250 / Haben 0 gives 250, and Soll 0 / Haben 250 gives −250. Rounding to
                    // two places keeps double noise from leaving a near-zero amount.
                    oBuchung.BETRAG = Math.Round(oBuchung.BetragSoll - oBuchung.BetragHaben, 2);
                    // Rows whose debit and credit cancel to zero are dropped. Rows with neither
                    // column present also land here.
                    if (oBuchung.BETRAG == 0)
                    {
                        continue;
                    }

                    //KOST1
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kostenstelle", out intColName))
                    {
                        // An empty cost-centre field sets KOST1 to an empty string explicitly.
                        if (string.IsNullOrEmpty(items[intColName].Replace("\"", "")))
                        {
                            oBuchung.KOST1 = "";
                        }
                        else
                        {
                            oBuchung.KOST1 = items[intColName].Replace("\"", ""); // KOTR_KOST1
                            // A non-empty cost centre that is not an integer is replaced by
                            // "99999" on both sides. An empty cost centre stays "" and matches no
                            // entry in Dict_Kost1.
                            if (!Int64.TryParse(oBuchung.KOST1, out Int64 result))
                            {
                                oBuchung.KOST1 = "99999";
                                oBuchung.GKOST1 = "99999";
                            }
                        }
                    }
                    // Mapped cost centres replace the imported value, and the counter cost centre
                    // gets the same value. When the "Kostenstelle" column is missing, KOST1 keeps
                    // its default value from Buchung.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(oBuchung.KOST1))
                    {
                        // Dict_Kost1 holds the cost-centre mapping of the old chart. The
                        // placeholder "99999" is looked up there like any other key.
                        oBuchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[oBuchung.KOST1];
                        //default auf Gegan der Kost
                        oBuchung.GKOST1 = oBuchung.KOST1;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStId Nr", out intColName))
                    {
                        // The VAT ID is copied as written, with only the quotes removed.
                        oBuchung.BUCH_USTID = items[intColName].Replace("\"", ""); // USTIDNR
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt", out intColName))
                    {
                        // The USt column goes into free field 2 and USt Satz into free field 3,
                        // both as plain text without conversion.
                        oBuchung.BU_FREIESFELD2 = items[intColName].Replace("\"", ""); // USTVERPROZ
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt Satz", out intColName))
                    {
                        oBuchung.BU_FREIESFELD3 = items[intColName].Replace("\"", ""); // USTPROZ
                    }

                    // If the old counter-account equals one of the new carry-forward accounts, the
                    // row is kept as a carry-forward posting with key "7", and its amount is also
                    // stored as BetragSaldovortrag. Every other row is posted against the clearing
                    // account with key "4".
                    if (Convert.ToInt64(oBuchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // The carry-forward tests compare the old counter-account with the new
                        // carry-forward numbers, so a match needs the export to use those same
                        // numbers.
                        oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        oBuchung.BUCHUNGSSL = "7";
                        // Only carry-forward rows set BetragSaldovortrag. Other rows leave it at
                        // its default.
                        oBuchung.BetragSaldovortrag = oBuchung.BETRAG;
                    }
                    else
                        if (Convert.ToInt64(oBuchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        oBuchung.BUCHUNGSSL = "7";
                        oBuchung.BetragSaldovortrag = oBuchung.BETRAG;
                    }
                    else
                            if (Convert.ToInt64(oBuchung.AltGegenkonto) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        oBuchung.BUCHUNGSSL = "7";
                        oBuchung.BetragSaldovortrag = oBuchung.BETRAG;
                    }
                    else
                    {
                        // Rows without a carry-forward match get the clearing account as
                        // counter-account. The old number stays available in BU_FREIESFELD1.
                        oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        oBuchung.BUCHUNGSSL = "4";
                    }

                    // Only rows that passed every check above are added, in the order of the file.
                    thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                }
                catch (Exception e)
                {
                    if (oBuchung.ErrorResult(e, zeile).ToString() == "OK") { continue; }
                    // Any answer other than OK ends the method. Postings already added stay in
                    // ListeBuchung.
                    return;
                }
            }
            liBuchungen.Clear();
        }

        /// <summary>
        /// Builds postings from the balance list: one opening-balance posting and one posting per
        /// non-zero monthly debit or credit total, for months 1 to 12, each against the clearing
        /// account.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var liBuchungen = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zeile = 0;
            foreach (var items in liBuchungen.Skip(1))
            {
                zeile++;

                // oSaldo only collects the totals of this row. This method stores no balance
                // record.
                var oSaldo = new Saldo();
                var oBuchung = new Buchung();
                var oUnterkonto = new Unterkonto();
                // The booking circle stays 0 for every booking created here.
                var intBuchungskreis = 0;
                // These keep the account data found at the start of the row. Every booking created
                // for the row reuses them after oBuchung is replaced by a new object.
                var strKontoNeu_Eroject = string.Empty;       //Null (1234)
                var strKontoNeu = string.Empty;             //Null (1234)
                var strUKonto = string.Empty;               //Null (Kost)

                try
                {
                    //KONTO
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out var intColName))
                    {
                        oBuchung.AltKonto = items[intColName].Replace("\"", string.Empty);
                        if (double.TryParse(oBuchung.AltKonto, out var result)) { oBuchung.AltKonto = result.ToString(); }

                        var skip = false;
                        if (double.TryParse(oBuchung.AltKonto, out _))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(oBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(oBuchung.AltKonto);
                        }
                        if (skip == true) { continue; }
                        // The new number comes from Ermitteln_Konto, as in Buchungen. UKONTO_KONTO
                        // is read from oBuchung after this call and saved with the new number.
                        oBuchung.KONTO = oBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, oUnterkonto).ToString();

                        if (oBuchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(oBuchung);
                            continue;
                        }

                        // The saved value is the old number after leading zeros were removed, for
                        // example "1200" for "01200".
                        strKontoNeu_Eroject = oBuchung.AltKonto;
                        strKontoNeu = oBuchung.KONTO;
                        strUKonto = oBuchung.UKONTO_KONTO;
                    }
                    else { continue; }

                    //SVkontos können mich mal...
                    if (!(oBuchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || oBuchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || oBuchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()))
                    {
                        // Reaching this point means the new number is none of the three
                        // carry-forward accounts. Rows for those accounts create no bookings in
                        // this method.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Soll", out intColName))
                        {
                            // As in Buchungen, an empty or malformed amount throws and sends the
                            // row to ErrorResult.
                            oSaldo.EbSoll = Convert.ToDouble(items[intColName].Replace("\"", "")); // EBSOLL
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Haben", out intColName))
                        {
                            oSaldo.EbHaben = Convert.ToDouble(items[intColName].Replace("\"", "")); // EBHABEN
                        }
                        // Opening balance = debit carry-forward − credit carry-forward, rounded to
                        // two places. For example, 1,500.00 − 200.00 gives 1,300.00.
                        oSaldo.EbSaldo = Math.Round(oSaldo.EbSoll - oSaldo.EbHaben, 2);
                        // A month column that index.xml does not list keeps its default and
                        // creates no booking.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Soll", out intColName))
                        {
                            oSaldo.Soll01 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU1
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Haben", out intColName))
                        {
                            oSaldo.Haben01 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB1
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Soll", out intColName))
                        {
                            oSaldo.Soll02 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU2
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Haben", out intColName))
                        {
                            oSaldo.Haben02 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB2
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Soll", out intColName))
                        {
                            oSaldo.Soll03 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU3
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Haben", out intColName))
                        {
                            oSaldo.Haben03 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB3
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Soll", out intColName))
                        {
                            oSaldo.Soll04 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU4
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Haben", out intColName))
                        {
                            oSaldo.Haben04 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB4
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Soll", out intColName))
                        {
                            oSaldo.Soll05 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU5
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Haben", out intColName))
                        {
                            oSaldo.Haben05 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB5
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Soll", out intColName))
                        {
                            oSaldo.Soll06 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU6
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Haben", out intColName))
                        {
                            oSaldo.Haben06 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB6
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Soll", out intColName))
                        {
                            oSaldo.Soll07 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU7
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Haben", out intColName))
                        {
                            oSaldo.Haben07 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB7
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Soll", out intColName))
                        {
                            oSaldo.Soll08 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU8
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Haben", out intColName))
                        {
                            oSaldo.Haben08 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB8
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Soll", out intColName))
                        {
                            oSaldo.Soll09 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU9
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Haben", out intColName))
                        {
                            oSaldo.Haben09 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB9
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Soll", out intColName))
                        {
                            oSaldo.Soll10 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU10
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Haben", out intColName))
                        {
                            oSaldo.Haben10 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB10
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Soll", out intColName))
                        {
                            oSaldo.Soll11 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU11
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Haben", out intColName))
                        {
                            oSaldo.Haben11 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB11
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Soll", out intColName))
                        {
                            oSaldo.Soll12 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU12
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Haben", out intColName))
                        {
                            oSaldo.Haben12 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB12
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Soll", out intColName))
                        {
                            oSaldo.Soll13 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU13
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Haben", out intColName))
                        {
                            oSaldo.Haben13 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB13
                        }
                        //dieser ersetzt SU12
                        oSaldo.Soll12 = Math.Round(oSaldo.Soll12 + oSaldo.Soll13, 2);
                        // After the fold, month 13 is zero. For example, Soll12 100 and Soll13 20
                        // give Soll12 120.
                        oSaldo.Soll13 = 0;

                        //dieser ersetzt HAB12
                        oSaldo.Haben12 = Math.Round(oSaldo.Haben12 + oSaldo.Haben13, 2);
                        // Credits are folded the same way. For example, Haben12 40 and Haben13 10
                        // give Haben12 50.
                        oSaldo.Haben13 = 0;

                        // If the account conversion gave an empty number, the totals are read but
                        // no booking is created.
                        if (!string.IsNullOrEmpty(strKontoNeu))
                        {
                            //EB
                            if (oSaldo.EbSaldo != 0)
                            {
                                // Each booking starts from a new Buchung and takes its account
                                // data from the values saved at the top of the row.
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                // Key "7" marks the opening balance, while the monthly bookings
                                // below use "4". These are the same keys Buchungen uses for
                                // carry-forward and clearing postings.
                                oBuchung.BUCHUNGSSL = "7";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                // The opening-balance counter-account is chosen by the old number
                                // times the multipliers. For example, AltKonto 1200 × 1 up to the
                                // last general-ledger number gives the general-ledger
                                // carry-forward account. Inside the debtor range it gives the
                                // debtor carry-forward account. Anything else gives the creditor
                                // one.
                                if (Convert.ToInt64(oBuchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                }
                                else if (Convert.ToInt64(oBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(oBuchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // The debtor test uses the personal-account multiplier and
                                    // allows both ends of the range, unlike the ledger test just
                                    // above.
                                    oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                }
                                else
                                {
                                    oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                }
                                // The amount keeps the sign of EbSaldo: a debit opening balance is
                                // positive and a credit one negative.
                                oBuchung.BETRAG = oSaldo.EbSaldo;
                                // Opening balances are dated in fiscal month 1. BuchungsMonat maps
                                // the fiscal month to a date, so the calendar month and year
                                // follow the fiscal-year start.
                                oBuchung.WjMonat = 1;
                                // ToShortDateString formats with the current culture, and
                                // DateTime.Parse reads the text back with that same culture.
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                // The document number is account, underscore, fiscal month. For
                                // example, account 1200 in month 3 gives "1200_3". All debit and
                                // credit bookings of one account and month share that number.
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 01
                            if (oSaldo.Soll01 != 0)
                            {
                                // A month gets a debit booking only when its debit total is not
                                // zero. A month with both totals set yields two separate bookings.
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // Debit totals are posted as they are, so Soll01 = 120 gives an
                                // amount of 120.
                                oBuchung.BETRAG = oSaldo.Soll01;
                                oBuchung.WjMonat = 1;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 01
                            if (oSaldo.Haben01 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // A credit total is posted as a negative amount. For example,
                                // Haben01 = 50 gives −50, which matches the debit-minus-credit
                                // sign used for individual postings.
                                oBuchung.BETRAG = oSaldo.Haben01 * -1;
                                oBuchung.WjMonat = 1;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 02
                            if (oSaldo.Soll02 != 0)
                            {
                                // From month 2 onward, each block repeats the same steps. Only the
                                // total taken and WjMonat change.
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll02;
                                // WjMonat 2 means the second fiscal month, which BuchungsMonat
                                // turns into a calendar date after the fiscal-year start.
                                oBuchung.WjMonat = 2;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 02
                            if (oSaldo.Haben02 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben02 * -1;
                                oBuchung.WjMonat = 2;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 03
                            if (oSaldo.Soll03 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll03;
                                oBuchung.WjMonat = 3;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 03
                            if (oSaldo.Haben03 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben03 * -1;
                                oBuchung.WjMonat = 3;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 04
                            if (oSaldo.Soll04 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll04;
                                oBuchung.WjMonat = 4;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 04
                            if (oSaldo.Haben04 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben04 * -1;
                                oBuchung.WjMonat = 4;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 05
                            if (oSaldo.Soll05 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll05;
                                // Month 5 follows the same pattern, with BuchungsMonat(5) giving
                                // the date.
                                oBuchung.WjMonat = 5;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 05
                            if (oSaldo.Haben05 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben05 * -1;
                                oBuchung.WjMonat = 5;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 06
                            if (oSaldo.Soll06 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll06;
                                oBuchung.WjMonat = 6;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 06
                            if (oSaldo.Haben06 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben06 * -1;
                                oBuchung.WjMonat = 6;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 07
                            if (oSaldo.Soll07 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll07;
                                oBuchung.WjMonat = 7;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 07
                            if (oSaldo.Haben07 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben07 * -1;
                                oBuchung.WjMonat = 7;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 08
                            if (oSaldo.Soll08 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll08;
                                oBuchung.WjMonat = 8;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 08
                            if (oSaldo.Haben08 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben08 * -1;
                                oBuchung.WjMonat = 8;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 09
                            if (oSaldo.Soll09 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll09;
                                // Month 9 follows the same pattern, with BuchungsMonat(9) giving
                                // the date.
                                oBuchung.WjMonat = 9;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 09
                            if (oSaldo.Haben09 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben09 * -1;
                                oBuchung.WjMonat = 9;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 10
                            if (oSaldo.Soll10 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll10;
                                oBuchung.WjMonat = 10;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 10
                            if (oSaldo.Haben10 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben10 * -1;
                                oBuchung.WjMonat = 10;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 11
                            if (oSaldo.Soll11 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll11;
                                oBuchung.WjMonat = 11;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 11
                            if (oSaldo.Haben11 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Haben11 * -1;
                                oBuchung.WjMonat = 11;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Soll 12
                            if (oSaldo.Soll12 != 0)
                            {
                                // Month 12 now includes the month-13 debit total folded in above,
                                // so those movements are booked in the twelfth fiscal month.
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                oBuchung.BETRAG = oSaldo.Soll12;
                                oBuchung.WjMonat = 12;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                            //Haben 12
                            if (oSaldo.Haben12 != 0)
                            {
                                oBuchung = new Buchung();
                                oUnterkonto = new Unterkonto();
                                oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                oBuchung.BUCHUNGSKREIS = intBuchungskreis;
                                oBuchung.BUCHUNGSSL = "4";
                                oBuchung.AltKonto = strKontoNeu_Eroject;
                                oBuchung.KONTO = strKontoNeu;
                                oBuchung.UKONTO_KONTO = strUKonto;
                                oBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                // The month-12 credit also holds the folded month-13 credit,
                                // posted as a negative amount.
                                oBuchung.BETRAG = oSaldo.Haben12 * -1;
                                oBuchung.WjMonat = 12;
                                oBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(oBuchung.WjMonat)).ToShortDateString();
                                oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                oBuchung.BELEGDATUM = oBuchung.BUCHUNGSDATUMTAG;
                                oBuchung.BELEGNR = (oBuchung.KONTO + "_") + oBuchung.WjMonat.ToString();
                                oBuchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // OK continues with the next row. Any other answer ends the conversion.
                    // Bookings already added stay in ListeBuchung.
                    if (oBuchung.ErrorResult(e, zeile).ToString() == "OK") { continue; }
                    return;
                }
            }
            // The source rows are released once all bookings for the file have been added.
            liBuchungen.Clear();
        }
        #endregion

        #region Saldenliste
        /// <summary>
        /// Converts the balance list into balance records grouped by account type. In mode 0 it
        /// also creates the opening-balance postings.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows arrive split at tabs. Skip(1) drops the header, so zeile counts data rows from
            // 1.
            var liSaldenliste = Faktoren.PrepareData(path, new[] { "\t" }, encoding);
            var zeile = 0;
            foreach (var items in liSaldenliste.Skip(1))
            {
                zeile++;
                var oSaldo = new Saldo();
                // oBuchung is used only when an opening-balance posting is created in mode 0.
                var oBuchung = new Buchung();

                try
                {
                    // Balances are dated at the end of the fiscal year.
                    oSaldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    oSaldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Every balance record gets the clearing account as its counter-account.
                    oSaldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out var intColName))
                    {
                        // The old number is kept as read, leading zeros included. Convert.ToInt64
                        // and the skip check below work with its integer value.
                        oSaldo.AltKonto = items[intColName].Replace("\"", "");
                        // Only the part before a dot is kept, so sub-account balances add up under
                        // the main account number.
                        oSaldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(oSaldo.AltKonto, faktoren.KrWechselAktiv);
                        var s = oSaldo.KONTO.Split('.');
                        if (s.Length > 1) 
                        {
                            oSaldo.KONTO = s[0];
                        }
                        // Convert.ToInt64 throws on a non-numeric converted number, and the row
                        // then goes to ErrorResult.
                        oSaldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(oSaldo.KONTO), oSaldo.AltKonto, faktoren);
                    }
                    else { continue; }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontobezeichnung", out intColName))
                    {
                        // The account name comes from the balance list, not from the chart of
                        // accounts.
                        oSaldo.BEZEICHNUNG = items[intColName].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Datum gebucht bis", out intColName))
                    {
                        // The booked-up-to date is stored as text without parsing.
                        oSaldo.DatumGebuchtHoechst = items[intColName].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Soll", out intColName))
                    {
                        oSaldo.EbSoll = Convert.ToDouble(items[intColName].Replace("\"", "")); // EBSOLL
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Saldovortrag Haben", out intColName))
                    {
                        oSaldo.EbHaben = Convert.ToDouble(items[intColName].Replace("\"", "")); // EBHABEN
                    }
                    // The opening balance uses the same formula as in Buchungen_Saldenliste.
                    oSaldo.EbSaldo = Math.Round(oSaldo.EbSoll - oSaldo.EbHaben, 2);

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Jahressaldo Soll", out intColName))
                    {
                        // The yearly totals from the file are stored as read. JvkzSoll and
                        // JvkZHaben below are summed from the months instead.
                        oSaldo.SaldoJahrSoll = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU1
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Jahressaldo Haben", out intColName))
                    {
                        oSaldo.SaldoJahrHaben = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB1
                    }

                    // A missing month column leaves that month at its default.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Soll", out intColName))
                    {
                        oSaldo.Soll01 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU1
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 01 Haben", out intColName))
                    {
                        oSaldo.Haben01 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB1
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Soll", out intColName))
                    {
                        oSaldo.Soll02 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU2
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 02 Haben", out intColName))
                    {
                        oSaldo.Haben02 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB2
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Soll", out intColName))
                    {
                        oSaldo.Soll03 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU3
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 03 Haben", out intColName))
                    {
                        oSaldo.Haben03 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB3
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Soll", out intColName))
                    {
                        oSaldo.Soll04 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU4
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 04 Haben", out intColName))
                    {
                        oSaldo.Haben04 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB4
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Soll", out intColName))
                    {
                        oSaldo.Soll05 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU5
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 05 Haben", out intColName))
                    {
                        oSaldo.Haben05 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB5
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Soll", out intColName))
                    {
                        oSaldo.Soll06 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU6
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 06 Haben", out intColName))
                    {
                        oSaldo.Haben06 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB6
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Soll", out intColName))
                    {
                        oSaldo.Soll07 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU7
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 07 Haben", out intColName))
                    {
                        oSaldo.Haben07 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB7
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Soll", out intColName))
                    {
                        oSaldo.Soll08 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU8
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 08 Haben", out intColName))
                    {
                        oSaldo.Haben08 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB8
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Soll", out intColName))
                    {
                        oSaldo.Soll09 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU9
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 09 Haben", out intColName))
                    {
                        oSaldo.Haben09 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB9
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Soll", out intColName))
                    {
                        oSaldo.Soll10 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU10
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 10 Haben", out intColName))
                    {
                        oSaldo.Haben10 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB10
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Soll", out intColName))
                    {
                        oSaldo.Soll11 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU11
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 11 Haben", out intColName))
                    {
                        oSaldo.Haben11 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB11
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Soll", out intColName))
                    {
                        oSaldo.Soll12 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU12
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 12 Haben", out intColName))
                    {
                        oSaldo.Haben12 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB12
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Soll", out intColName))
                    {
                        oSaldo.Soll13 = Convert.ToDouble(items[intColName].Replace("\"", "")); // SU13
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Monat 13 Haben", out intColName))
                    {
                        oSaldo.Haben13 = Convert.ToDouble(items[intColName].Replace("\"", "")); // HAB13
                    }

                    // Soll14 and Haben14 are never read in this method, so they add their default
                    // values to the yearly totals. Month 13 is not folded here, unlike in
                    // Buchungen_Saldenliste; it counts as its own period.
                    oSaldo.JvkzSoll = Math.Round(oSaldo.Soll01 + oSaldo.Soll02 + oSaldo.Soll03 + oSaldo.Soll04 + oSaldo.Soll05 + oSaldo.Soll06 + oSaldo.Soll07 + oSaldo.Soll08 + oSaldo.Soll09 + oSaldo.Soll10 + oSaldo.Soll11 + oSaldo.Soll12 + oSaldo.Soll13 + oSaldo.Soll14, 2);
                    oSaldo.JvkZHaben = Math.Round(oSaldo.Haben01 + oSaldo.Haben02 + oSaldo.Haben03 + oSaldo.Haben04 + oSaldo.Haben05 + oSaldo.Haben06 + oSaldo.Haben07 + oSaldo.Haben08 + oSaldo.Haben09 + oSaldo.Haben10 + oSaldo.Haben11 + oSaldo.Haben12 + oSaldo.Haben13 + oSaldo.Haben14, 2);
                    // JahrBewegung is the net movement of the year. For example, debit 300 and
                    // credit 500 give −200.
                    oSaldo.JahrBewegung = Math.Round(oSaldo.JvkzSoll - oSaldo.JvkZHaben, 2);
                    // EndSaldo = opening balance + yearly debit − yearly credit. For example, EB
                    // 1,000, debit 300 and credit 500 give 800.
                    oSaldo.EndSaldo = Math.Round(oSaldo.EbSaldo + oSaldo.JvkzSoll - oSaldo.JvkZHaben, 2);

                    // This classification uses the old number times the ledger multiplier, the
                    // same rule Konten uses, so balances fall into the same groups as the master
                    // accounts.
                    if (Convert.ToInt64(oSaldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        oSaldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(oSaldo);
                    }
                    else
                    if (Convert.ToInt64(oSaldo.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(oSaldo.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // The debtor test needs the product to be strictly above
                        // Neu_Skr_Bis_Sachkonten and strictly below Neu_Skr_Von_Kreditoren.
                        oSaldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(oSaldo);
                    }
                    else
                    {
                        // Everything not caught above is filed as a creditor balance, for example
                        // a product at or above Neu_Skr_Von_Kreditoren.
                        oSaldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(oSaldo);
                    }
                    #region EBSALDI

                    // The opening balance is booked here only in mode 0. In mode 1,
                    // Buchungen_Saldenliste has already created an "EB-Vortrag" booking for each
                    // account with a non-zero opening balance. Booking it here as well would count
                    // it twice.
                    if (oSaldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        oBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // The posting is dated at the fiscal-year start, and WjMonat is that
                        // date's calendar month. A year starting 01.07.2023 gives WjMonat 7, while
                        // Buchungen_Saldenliste uses 1.
                        oBuchung.BELEGDATUM = faktoren.Wj_Beginn;
                        oBuchung.BUCHUNGSDATUMTAG = oBuchung.BELEGDATUM;
                        oBuchung.KaldenderJahrJahr = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        oBuchung.KaldenderJahrMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                        oBuchung.WjMonat = DateTime.Parse(oBuchung.BUCHUNGSDATUMTAG).Month;
                        // The skip check uses the old number, as in the two posting methods.
                        oBuchung.AltKonto = oSaldo.AltKonto;
                        var skip = false;
                        if (double.TryParse(oBuchung.AltKonto, out _))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(oBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(oBuchung.AltKonto);
                        }
                        // A skipped account loses only its opening-balance booking. Its balance
                        // row was already added to one of the balance lists above.
                        if (skip == true) { continue; }
                        // A positive opening balance is posted as a debit and a negative one as a
                        // credit.
                        oBuchung.BETRAG = oSaldo.EbSaldo;
                        // The document number is the data row number of the balance list, counted
                        // from 1 after the header.
                        oBuchung.BELEGNR = zeile.ToString();
                        oBuchung.BUCHUNGSTEXT = "Saldovortrag";
                        // KONTO is the converted number as left by the steps above. Any part after
                        // a dot was cut off before NEU_KontoNummernErweiternKonto ran.
                        oBuchung.KONTO = oSaldo.KONTO;
                        oBuchung.BUCHUNGSSL = "7";
                        // Unlike the list classification above, this test uses the already
                        // converted new number with no multiplier.
                        if (Convert.ToInt64(oSaldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            // Ledger accounts take the ledger carry-forward account, and the two
                            // branches below give debtors and creditors their own.
                            oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            oBuchung.TypKonto = "S";
                        }
                        else
                            if (Convert.ToInt64(oSaldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(oSaldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            oBuchung.TypKonto = "D";
                        }
                        else
                        {
                            oBuchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            oBuchung.TypKonto = "K";
                        }
                        // The posting is added only after the skip check, so skipped accounts keep
                        // their balance row but get no opening-balance posting.
                        thirdPartyProvidersImport.ListeBuchung.Add(oBuchung);
                    }
                    #endregion
                }
                catch (Exception e)
                {
                    // OK skips the row. Any other answer ends the method before the balance lists
                    // are sorted.
                    if (oSaldo.ErrorResult(e, zeile).ToString() == "OK") { continue; }
                    return;
                }
            }
            // The source rows are cleared before the three balance lists are sorted.
            liSaldenliste.Clear();
            // The balance lists are sorted numerically by the new account number.
            thirdPartyProvidersImport.ListeSaldenSachkonten = (from k in thirdPartyProvidersImport.ListeSaldenSachkonten orderby Convert.ToInt64(k.KONTO) select k).ToList();
            //Debitoren            
            thirdPartyProvidersImport.ListeSaldenDebitoren = (from k in thirdPartyProvidersImport.ListeSaldenDebitoren orderby Convert.ToInt64(k.KONTO) select k).ToList();
            //Kreditoren            
            thirdPartyProvidersImport.ListeSaldenKreditoren = (from k in thirdPartyProvidersImport.ListeSaldenKreditoren orderby Convert.ToInt64(k.KONTO) select k).ToList();
        }
        /// <summary>
        /// Account numbers read from the balance list in DatenEinlesen. Konten only takes over an
        /// account whose number is a key here, unless it is empty. Keys are stored without leading
        /// zeros, so "00012" is stored as "12". DatenEinlesen clears it at the start of each run,
        /// so entries never carry over between calls on the same object.
        /// </summary>
        private Dictionary<string, int> Dict_Konten_Einzeln = new Dictionary<string, int>();
        #endregion
    }
}
