/*
 * Recognises and imports an export whose index.xml describes semicolon-separated tables named
 * sachposten.txt, sachkonto.txt, debitor.txt and kreditor.txt. MandantenstammAusWirtschaftsjahr
 * derives one client record from index.xml and those tables, while DatenEinlesen drives the
 * import. DatenEinlesen first has DatenfelderErmitteln map column names to positions.
 * Verdichtungen1 and Verdichtungen2 then derive collective accounts and skip accounts from the
 * postings, and only after that do the ledger, customer, vendor and posting readers run. The
 * customer and vendor readers look up the Dict_Verdichtung field, and the later readers query the
 * skip list on the old chart object, so this order must stay.
 */
#region

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Microsoft.VisualBasic;

#endregion


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider whose members mostly return fixed option values. The state kept between calls is
    /// Dict_Verdichtung, the encoding used for every table read, and three settable flags.
    /// index.xml itself is loaded by XmlDocument and does not use that encoding.
    /// </summary>
    internal class MicrosoftDynamicsDE : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing mode. The postings reader that DatenEinlesen runs is the Bsl4 variant,
        /// which hands its lines to Buchungen_Einzeln_BSL4.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;


        // Anlagenbuchhaltung
        public bool chk_Anlagenbuchhaltung_Enabled => false;

        /// <summary>
        /// Asset accounting is both unchecked and disabled, and no reader here takes asset data.
        /// Buchungen_Sachkonten_Only_Bsl4 even drops every posting whose counter account type is
        /// Anlage.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked => false;

        // Buchungen
        public bool chk_Buchungen_Enabled => true;

        /// <summary>
        /// Postings, customers, ledger accounts and vendors are all checked and enabled.
        /// DatenEinlesen still reads a table only when the matching Chk flag on the passed Faktoren
        /// is set.
        /// </summary>
        public bool chk_Buchungen_Checked => true;

        // Debitoren
        public bool chk_Debitoren_Enabled => true;

        public bool chk_Debitoren_Checked => true;

        // Finanzbuchhaltung
        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;

        // Kreditoren
        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;

        // Mandant
        public bool chk_Mandant_Enabled => false;

        /// <summary>
        /// Mandant is the only option returned as checked but not enabled.
        /// </summary>
        public bool chk_Mandant_Checked => true;

        // OPListen
        public bool chk_OpListen_Enabled => false;

        /// <summary>
        /// Open-item lists are off and disabled, and DatenEinlesen searches for no open-item table.
        /// </summary>
        public bool chk_OpListen_Checked => false;

        // Sachkonten
        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        // Saldenlisten
        public bool chk_SaldenListen_Enabled => true;

        /// <summary>
        /// Balance lists are on, but no separate balance table is read. Balances come from the
        /// Bewegung and BewegungMW columns of the ledger, customer and vendor tables.
        /// </summary>
        public bool chk_SaldenListen_Checked => true;


        // Weitere Optionen

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;

        public bool skipKonten_Standard => false;


        // Konten-Voranstellung Pers
        public bool Praefix_Freischalten => true;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => true;


        // Konten Personenkonten Prefix
        public int Praefix_Txt_Debitoren_Value => 1;

        public int Praefix_Txt_Kreditoren_Value => 7;

        /// <summary>
        /// The class does not override ToString, so this yields the namespace-qualified type name.
        /// Callers split it on dots and take the last part to get the bare class name stored as
        /// Provider.
        /// </summary>
        public string NameDerKlasse => ToString();


        /// <summary>
        /// Maps a person account number, after prefix and numeric normalising, to the ledger
        /// account it was posted against. Verdichtungen2 clears and refills it, and Debitorenstamm
        /// and Kreditorenstamm read it. Its keys therefore only match if both sides transform the
        /// number the same way.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Used for the ledger, customer, vendor and postings tables alike. A differently encoded
        /// export would garble umlauts in names and in column values such as LänderRegionscode.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        #region Methoden

        //--------------
        // Sonderfunktionen
        //--------------

        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Returns true only when the given paths include a file named exactly sachposten.txt,
            // ignoring case, and a file whose name contains "index". For example, Sachposten.txt
            // together with INDEX.XML gives true, and index.xml alone gives false.
            var IsFremdanbieter = false;
            var filename_buchung = "sachposten.txt";
            var filename_analyse = "index";
            var isBuchungsdatei = false;
            var isIndex = false;
            foreach (var file in FremdanbieterInfos)
            {
                var info = new FileInfo(file);
                if (info.Name.ToLower().Equals(filename_buchung))
                {
                    isBuchungsdatei = true;
                }

                // Contains rather than Equals, so any name with index in it counts, for example
                // index.xml or index.dtd.
                if (info.Name.ToLower().Contains(filename_analyse))
                {
                    isIndex = true;
                }
            }

            // The non-short-circuit & on two plain bools gives the same result as &&.
            if (isBuchungsdatei & isIndex)
            {
                IsFremdanbieter = true;
            }

            return IsFremdanbieter;
        }

        public List<string> EmbeddedProvider()
        {
            // The provider names this class answers for. SetControls compares against exactly
            // these strings.
            return new List<string> { "Navision", "MicrosoftDynamicsDE" };
        }

        public bool SetControls(string ProviderName)
        {
            var Enabled = false;
            var Provider = EmbeddedProvider();
            // Returns true on the first exact match. The comparison is ordinal and case-sensitive,
            // so a name differing only in case gives false.
            foreach (var name in Provider)
            {
                if (name == ProviderName)
                {
                    Enabled = true;
                    break;
                }
            }

            return Enabled;
        }

        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(
            string ProviderName,
            string PathZeitraum,
            string ErkennungArt,
            Faktoren faktoren)
        {
            // Every normal return below adds exactly one record to this list. Exceptions outside
            // the inner try blocks, for example from loading a broken index.xml, leave the method
            // instead.
            var Result = new List<Mandantenstamm>();
            FileInfo file;
            var analyse = new Analyse();
            var mandantenstamm = new Mandantenstamm();

            // Only the exact string "manuell" runs the provider check. Any other value, including
            // null, marks the record as usable without checking.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }


            // After a failed check, the record goes back with an empty client number when
            // ErrorResult reports OK. Otherwise it falls through to the end and is returned as it
            // stands, with no detection done.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Result.Add(mandantenstamm);
                    return Result;
                }
            }
            else
            {
                var ListJahre = new List<string>();
                var filename_analyse = "index.xml";
                // Searches all subfolders. The count decides whether the folder holds exactly one
                // fiscal year.
                ListJahre = Directory
                    .EnumerateFiles(PathZeitraum, filename_analyse.ToLower(), System.IO.SearchOption.AllDirectories)
                    .ToList();
                // Two or more index.xml files, for example one per year folder, reject the whole
                // folder with Result false. With none, the search continues, but name and dates
                // stay unset because indexOriginalXml is then null.
                if (ListJahre.Count > 1)
                {
                    // Called for its own effect. The string it is converted to is not kept.
                    mandantenstamm.Error_AnzahlJahre_Result(ListJahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ListJahre.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Result.Add(mandantenstamm);
                    return Result;
                }

                // Replaces the parameter with a fresh Faktoren, so the caller's object is never
                // read or changed here. Path_Import must be set before DatenfelderErmitteln,
                // because that method searches from it.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport import = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;
                // Fills import.Dict_Sachkonten from index.xml. The special-account search below
                // reads its Name and Nr positions from there.
                DatenfelderErmitteln(filename_analyse, import, faktoren);

                var sachkonten_Original_txt = "sachkonto.txt";
                var personenkonto_Debitoren_Original_1_txt = "debitor.txt";
                var personenkonto_Kreditoren_Original_1_txt = "kreditor.txt";
                // Null when no index.xml was found. File.Exists then returns false and both
                // index.xml blocks are skipped.
                var indexOriginalXml = ListJahre.FirstOrDefault();

                if (File.Exists(indexOriginalXml))
                {
                    file = new FileInfo(indexOriginalXml);
                    var pathname = file.Directory.Name;
                    var datasuppliers = new List<string>();
                    var xmlDoc = new XmlDocument();
                    xmlDoc.Load(file.FullName);
                    // InnerXml keeps entities escaped, hence the &amp; handling below. Removing
                    // every "/" turns closing tags into opening tags. For example,
                    // <Name>A</Name><Location>B</Location> becomes
                    // <Name>A<Name><Location>B<Location>.
                    var xmlNList = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (var i = 0; i < xmlNList.Count; i++)
                    {
                        datasuppliers.Add(xmlNList[i].InnerXml.Replace("/", ""));
                    }

                    for (var i = 0; i < datasuppliers.Count; i++)
                    {
                        var text = new string[] { "<Name>", "<Location>", "<Comment>" };
                        // Splitting the example above on the three tag strings gives "", "A", "",
                        // "B", "", so index 1 is the name and index 3 the location. This holds
                        // only when Name comes before Location, and a "/" inside the name itself
                        // is lost.
                        var split = datasuppliers[i].Split(text, StringSplitOptions.None);
                        // The escaped ampersand is written out as "und", so "Müller &amp; Sohn"
                        // becomes "Müller und Sohn".
                        var mandant = split[1].Replace("&amp;", "und");
                        var ort = split[3];
                        // With several DataSupplier entries, each pass overwrites these fields, so
                        // the last supplier wins.
                        mandantenstamm.Name1 = mandant;
                        mandantenstamm.Kurzbezeichnung = mandant;
                        mandantenstamm.Ort = ort;
                        // The folder holding index.xml becomes the original accounting path. Later
                        // steps of the import search relative to it.
                        mandantenstamm.PathOriginalFibu = file.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }
                }

                // Second pass over the same index.xml, this time for the fiscal year's start and
                // end dates.
                if (File.Exists(indexOriginalXml))
                {
                    try
                    {
                        var listURLfromXml = new List<string>();
                        file = new FileInfo(indexOriginalXml);
                        mandantenstamm.PathOriginalFibu = file.DirectoryName;
                        var xmlDoc = new XmlDocument();
                        try
                        {
                            xmlDoc.Load(file.FullName);
                            // Collects every URL element's text. A load or parse failure here is
                            // swallowed and leaves the list empty, so no dates are found.
                            var xmlNList = xmlDoc.DocumentElement.GetElementsByTagName("URL");
                            for (var i = 0; i <= xmlNList.Count - 1; i++)
                            {
                                listURLfromXml.Add(xmlNList[i].InnerXml);
                            }

                            // The default string order decides which table's period is used. Only
                            // the first URL that yields a period counts below.
                            listURLfromXml = listURLfromXml.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {
                            
                        }

                        var zrDates = new Zeitraum();
                        var ListZrDates = new List<Zeitraum>();
                        var xmlDoc2 = new XmlDocument();
                        xmlDoc2.Load(file.FullName);
                        // Every Table element below a Media element, at any depth. Each is matched
                        // to a URL by its own URL child.
                        var tabelElements = xmlDoc2.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            // For each URL in sorted order, finds the table with that URL and
                            // records at most one period from its Validity element. Tables without
                            // Validity add nothing.
                            for (var i = 0; i < listURLfromXml.Count; i++)
                            {
                                foreach (XmlNode tE in tabelElements)
                                {
                                    // A Table without a URL child makes SelectSingleNode return
                                    // null and throw here. The outer catch then ends the whole
                                    // search with the periods found so far.
                                    var nodeName = tE.SelectSingleNode("URL").InnerText;
                                    if (nodeName == listURLfromXml[i])
                                    {
                                        var validity = tE.SelectSingleNode("Validity");
                                        if (validity != null)
                                        {
                                            try
                                            {
                                                // Takes the first child of Validity that has both
                                                // From and To. A child missing either is skipped by
                                                // the continue below.
                                                foreach (XmlNode child in validity.ChildNodes)
                                                {
                                                    zrDates = new Zeitraum();
                                                    zrDates.Datei = listURLfromXml[i];
                                                    try
                                                    {
                                                        zrDates.Anfang = child.SelectSingleNode("From").InnerText;
                                                        zrDates.Ende = child.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    ListZrDates.Add(zrDates);
                                                    // Keeps just the first complete From/To pair of this
                                                    // table.
                                                    break;
                                                }
                                            }
                                            catch (Exception)
                                            {
                                                
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        {

                        }

                        var list = new List<string>();

                        // The loop stops after one entry, so only the period of the first matching
                        // table is used, as "From;To".
                        if (ListZrDates.Count > 0)
                        {
                            foreach (var line in ListZrDates)
                            {
                                list.Add(line.Anfang + ";" + line.Ende);
                                break;
                            }

                            var array = list[0].Split(';');
                            // In these custom formats "/" stands for the date separator of the
                            // passed culture, which for de-DE is ".". So "dd/MM/yyyy" matches
                            // "01.04.2023", while a literal slash in the text does not match.
                            var dates = new[]
                            {
                                "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"
                            };

                            // On a match, the text is sliced by fixed positions. For "01.04.2023",
                            // day is "01", month "04" and year "2023", and the same slicing is
                            // applied to the end date.
                            if (DateTime.TryParseExact(array[0], dates, new CultureInfo("de-DE"),
                                    DateTimeStyles.None, out _))
                            {
                                mandantenstamm.WjBeginn = array[0];
                                mandantenstamm.WjBeginnTag = array[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = array[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = array[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEnde = array[1];
                                mandantenstamm.WjEndeTag = array[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = array[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = array[1].Substring(6, 4);
                            }
                            else
                            {
                                // Any text that fails the formats is read as compact yyyyMMdd. For
                                // example, "20230401" gives day "01", month "04", year "2023" and
                                // WjBeginn "01.04.2023". A shorter text throws and ends in the
                                // message below.
                                mandantenstamm.WjBeginnTag = array[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = array[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = array[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." +
                                                          mandantenstamm.WjBeginnMonat + "." +
                                                          mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeTag = array[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = array[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = array[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." +
                                                        mandantenstamm.WjEndeMonat + "." +
                                                        mandantenstamm.WjEndeJahr;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Shows the error and carries on. The record keeps whatever name and dates
                        // were set before the failure.
                        MessageBox.Show(@ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK,
                            MessageBoxIcon.Information);
                    }
                }

                // Everything up to 797 shares one catch that shows the message. Any failure in
                // the special-account search or the length detection therefore leaves the record
                // as it stands and continues with the dtb_mandant2.csv step.
                try
                {
                    var ueberschriften_txt_Standart = new List<string>();
                    var ueberschriften_txt = new List<string>();
                    // Looks for the ledger table in all subfolders, trying "sachkonto .txt" with a
                    // space when the plain name is missing. Only the first file found is read.
                    ueberschriften_txt_Standart = Directory.EnumerateFiles(PathZeitraum,
                        sachkonten_Original_txt.Replace(" ", string.Empty).ToLower(),
                        System.IO.SearchOption.AllDirectories).ToList();
                    if (ueberschriften_txt_Standart.Count == 0)
                    {
                        ueberschriften_txt_Standart = Directory.EnumerateFiles(PathZeitraum,
                            "sachkonto .txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    }

                    if (ueberschriften_txt_Standart.Count > 0)
                    {
                        // Default columns are 1 for the account name and 0 for the number.
                        // index.xml positions override them when DatenfelderErmitteln mapped Name
                        // and Nr.
                        var index_sk_1 = 1;
                        var index_sk_3 = 0;
                        if (import.Dict_Sachkonten.TryGetValue("Name", out var res))
                        {
                            index_sk_1 = res;
                        }

                        if (import.Dict_Sachkonten.TryGetValue("Nr", out var res2))
                        {
                            index_sk_3 = res2;
                        }

                        if (import.Dict_Sachkonten.TryGetValue("Nr.", out var res3))
                        {
                            index_sk_3 = res3;
                        }

                        // Each of the seven numbers stays empty when no row matches its keyword,
                        // and empty values are passed on to SkrParameter as they are.
                        var kontoBank = string.Empty;
                        var kontoFordLul = string.Empty;
                        var kontoGeldtransit = string.Empty;
                        var kontoKasse = string.Empty;
                        var kontoEntgeltErworb = string.Empty;
                        var kontoBilanzeroeffnungskonto = string.Empty;
                        var kontoVerbindlKL = string.Empty;
                        ueberschriften_txt =
                            File.ReadAllLines(ueberschriften_txt_Standart[0], encoding)
                                .ToList();
                        // Each keyword search scans the rows in file order. It skips total and
                        // heading rows, and takes the number of the first row whose name starts
                        // with the keyword after quotes are removed and the text is lower-cased.
                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            // A row with only one field throws here. The shared catch below then
                            // ends all remaining searches and the length detection.
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            // Rows whose third field contains summe, ueberschrift, bis-summe or
                            // von-summe are headings or totals, not postable accounts.
                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                            {
                                // Quotes and typographic quotes are removed, and the Int64 round
                                // trip drops leading zeros. For example, "01200" with the name
                                // "Bank Sparkasse" gives kontoBank "1200". A non-numeric number
                                // throws into the shared catch.
                                kontoBank = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoBank = Convert.ToString(Convert.ToInt64(kontoBank));
                                // Stops at the first match, so a second bank account further down
                                // is ignored.
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Same scan as for the bank, for a name starting with "ford lul".
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                            {
                                kontoFordLul = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoFordLul = Convert.ToString(Convert.ToInt64(kontoFordLul));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Same scan as for the bank, for a name starting with "geldtransit".
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower()
                                .StartsWith("geldtransit"))
                            {
                                kontoGeldtransit = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoGeldtransit = Convert.ToString(Convert.ToInt64(kontoGeldtransit));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Here the text is lower-cased before the typographic quotes are
                            // removed. The result is the same as in the other searches.
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                            {
                                kontoKasse = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoKasse = Convert.ToString(Convert.ToInt64(kontoKasse));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Same scan for a name starting with "entgelt erworb konz".
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower()
                                .StartsWith("entgelt erworb konz"))
                            {
                                kontoEntgeltErworb = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3)
                                    .Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoEntgeltErworb = Convert.ToString(Convert.ToInt64(kontoEntgeltErworb));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Writes into the same variable as the previous search, so when both
                            // names occur, the EDV-Software number is the one passed on.
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                kontoEntgeltErworb = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoEntgeltErworb = Convert.ToString(Convert.ToInt64(kontoEntgeltErworb));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Same scan for the opening balance account name.
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower()
                                .StartsWith("bilanzeroeffnungskonto"))
                            {
                                kontoBilanzeroeffnungskonto = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3)
                                    .Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoBilanzeroeffnungskonto =
                                    Convert.ToString(Convert.ToInt64(kontoBilanzeroeffnungskonto));
                                break;
                            }
                        }

                        for (var g = 0; g < ueberschriften_txt.Count; g++)
                        {
                            if (ueberschriften_txt[g].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower()
                                .Contains("summe"))
                            {
                                continue;
                            }

                            if (ueberschriften_txt[g].Split(';').Count() > 2 &&
                                (ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("ueberschrift") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("bis-summe") ||
                                 ueberschriften_txt[g].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower()
                                     .Contains("von-summe")))
                            {
                                continue;
                            }

                            // Same scan for a name starting with "verbdlk lul".
                            if (ueberschriften_txt[g].Split(';').ElementAt(index_sk_1).Replace("\"", string.Empty)
                                .Replace("„", string.Empty).Replace("“", string.Empty).ToLower()
                                .StartsWith("verbdlk lul"))
                            {
                                kontoVerbindlKL = ueberschriften_txt[g].Split(';').ElementAt(index_sk_3).Replace("\"", string.Empty)
                                    .Replace("„", string.Empty).Replace("“", string.Empty);
                                kontoVerbindlKL = Convert.ToString(Convert.ToInt64(kontoVerbindlKL));
                                break;
                            }
                        }

                        // Hands all seven numbers, found or empty, to the record. A non-empty
                        // LaengeSachkonten afterwards marks the ledger account length as
                        // determined.
                        mandantenstamm.SkrParameter(mandantenstamm, kontoBank, kontoFordLul, kontoGeldtransit,
                            kontoKasse, kontoEntgeltErworb, kontoBilanzeroeffnungskonto, kontoVerbindlKL);

                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    // Collects the length of each customer and vendor number, per type and
                    // combined, so that Personen_Laengen can work out the person account length.
                    var global_Personenkonto_Debitoren_generisch_txt_Standart = new List<string>();
                    var global_Personenkonto_Debitoren_generisch_txt = new List<string>();
                    var liste_Personenkonto_Debitoren = new List<int>();
                    var liste_Personenkonto_Gesamt = new List<int>();
                    var liste_Personenkonto_Kreditoren = new List<int>();

                    global_Personenkonto_Debitoren_generisch_txt_Standart = Directory
                        .EnumerateFiles(PathZeitraum,
                            personenkonto_Debitoren_Original_1_txt.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (global_Personenkonto_Debitoren_generisch_txt_Standart.Count > 0)
                    {
                        global_Personenkonto_Debitoren_generisch_txt =
                            File.ReadAllLines(global_Personenkonto_Debitoren_generisch_txt_Standart[0],encoding)
                                .ToList();
                        for (var i = 0; i < global_Personenkonto_Debitoren_generisch_txt.Count; i++)
                        {
                            // The first field of each row, stripped of quotes. Numeric values are
                            // normalised through double, so "00123" counts as length 3, while a
                            // non-numeric value such as "D0001" keeps length 5.
                            var key = global_Personenkonto_Debitoren_generisch_txt[i].Split(';').ElementAt(0)
                                .Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (double.TryParse(key, out double result))
                            {
                                key = result.ToString();
                            }

                            liste_Personenkonto_Debitoren.Add(key.Length);
                            liste_Personenkonto_Gesamt.Add(key.Length);
                        }
                    }

                    // The customer variables are reused for the vendor table, so they are cleared
                    // first.
                    global_Personenkonto_Debitoren_generisch_txt_Standart.Clear();
                    global_Personenkonto_Debitoren_generisch_txt.Clear();

                    global_Personenkonto_Debitoren_generisch_txt_Standart = Directory
                        .EnumerateFiles(PathZeitraum,
                            personenkonto_Kreditoren_Original_1_txt.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (global_Personenkonto_Debitoren_generisch_txt_Standart.Count > 0)
                    {
                        global_Personenkonto_Debitoren_generisch_txt =
                            File.ReadAllLines(global_Personenkonto_Debitoren_generisch_txt_Standart[0], encoding).ToList();
                        for (var i = 0; i < global_Personenkonto_Debitoren_generisch_txt.Count; i++)
                        {
                            var key = global_Personenkonto_Debitoren_generisch_txt[i].Split(';').ElementAt(0)
                                .Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (double.TryParse(key, out double result))
                            {
                                key = result.ToString();
                            }

                            liste_Personenkonto_Kreditoren.Add(key.Length);
                            liste_Personenkonto_Gesamt.Add(key.Length);
                        }
                    }

                    mandantenstamm.Personen_Laengen(mandantenstamm, liste_Personenkonto_Debitoren,
                        liste_Personenkonto_Kreditoren, liste_Personenkonto_Gesamt);

                    // Leaves with an empty client number when the length step marked the record as
                    // unusable.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        Result.Add(mandantenstamm);
                        return Result;
                    }

                    // A person account length below 5 digits, for example 4, raises the question
                    // below. Yes keeps the record and No discards it.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        if (MessageBox.Show(@"Die Personenkonten haben eine Länge kleiner 5-stellig.

Bitte fertigen Sie eine Umleitungstabelle an.

Diese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.

Wollen Sie die Daten dennoch einlesen?", @"Microsoft Dynamics + Navision - Länge Personenkonten",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                        {
                            global_Personenkonto_Debitoren_generisch_txt_Standart.Clear();
                            liste_Personenkonto_Debitoren.Clear();
                            liste_Personenkonto_Gesamt.Clear();
                            liste_Personenkonto_Kreditoren.Clear();
                            ueberschriften_txt_Standart.Clear();
                            ueberschriften_txt.Clear();
                            global_Personenkonto_Debitoren_generisch_txt.Clear();
                        }
                        else
                        {
                            global_Personenkonto_Debitoren_generisch_txt_Standart.Clear();
                            liste_Personenkonto_Debitoren.Clear();
                            liste_Personenkonto_Gesamt.Clear();
                            liste_Personenkonto_Kreditoren.Clear();
                            ueberschriften_txt_Standart.Clear();
                            ueberschriften_txt.Clear();
                            global_Personenkonto_Debitoren_generisch_txt.Clear();
                            // No replaces the record with a fresh, empty Mandantenstamm, so the
                            // caller gets no detected values at all.
                            mandantenstamm = new Mandantenstamm();
                            Result.Add(mandantenstamm);
                            return Result;
                        }
                    }


                    global_Personenkonto_Debitoren_generisch_txt_Standart.Clear();
                    global_Personenkonto_Debitoren_generisch_txt.Clear();
                    liste_Personenkonto_Gesamt.Clear();
                    ueberschriften_txt_Standart.Clear();
                    ueberschriften_txt.Clear();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk);
                }

                // Mandantenstamm aus Auflistung Gesamt
                var copiedFiles = Directory
                    .EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

                if (copiedFiles.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, copiedFiles);
                }
            }


            // Also reached when the provider check failed and ErrorResult did not report OK. The
            // record is then returned unfilled.
            Result.Add(mandantenstamm);
            return Result;
        }

        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            Kontenrahmen kontenrahmen_Neu)
        {
            // A fresh balance map per import run, so balance sums from an earlier run on the same
            // import object cannot merge into this one.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            FileInfo file;
            var path_sk = string.Empty;
            var path_dk = string.Empty;
            var path_kr = string.Empty;
            var path_bs = string.Empty;

            var global_Personenkonto_Debitoren_txt = "debitor.txt";
            var global_Personenkonto_Debitoren_global_txt = "debitoren.txt";
            var global_Personenkonto_Kreditoren_txt = "kreditor.txt";
            var global_Personenkonto_Kreditoren_global_txt = "kreditoren.txt";
            var sachkonten_Standart_txt = "sachkonto.txt";
            var buchungssaetze_Standart_txt = "sachposten.txt";

            // Scans every .txt file below the import path. When several files match one role, the
            // one enumerated last wins.
            var txt_Files = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories)
                .ToList();
            foreach (var line in txt_Files)
            {
                file = new FileInfo(line);
                // Spaces are removed, so "Sachkonto .txt" is treated like sachkonto.txt. The
                // plural names debitoren.txt and kreditoren.txt are accepted as well.
                var name_txt = file.Name.ToLower().Replace(" ", string.Empty);

                if (name_txt.Equals(global_Personenkonto_Debitoren_txt) ||
                    name_txt.Equals(global_Personenkonto_Debitoren_global_txt))
                {
                    // A table is only taken when its Chk flag is set. An empty path skips the
                    // matching reader below.
                    if (faktoren.Chk_Debitoren)
                    {
                        path_dk = file.FullName;
                    }
                }
                
                else if (name_txt.Equals(global_Personenkonto_Kreditoren_txt) ||
                         name_txt.Equals(global_Personenkonto_Kreditoren_global_txt))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_kr = file.FullName;
                    }
                }

                else if (name_txt.Equals(sachkonten_Standart_txt))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_sk = file.FullName;
                    }
                }

                else if (name_txt.Equals(buchungssaetze_Standart_txt))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_bs = file.FullName;
                    }
                }
            }

            var filename_analyse = "index.xml";
            // Must run before every reader, because all of them find their columns only through
            // the maps filled here.
            DatenfelderErmitteln(filename_analyse, thirdPartyProvidersImport, faktoren);

            // The first pass over the postings fills Dict_Verdichtung and the skip list. Without a
            // postings file this step is skipped, and Dict_Verdichtung keeps whatever an earlier
            // call on this instance left in it.
            if (!string.IsNullOrEmpty(path_bs))
            {
                Verdichtungen1(path_bs, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_sk))
            {
                // Runs before the person readers. Its balances are entered first in the shared
                // balance map, which the later readers add to when an account number repeats.
                Sachkontenstamm(path_sk, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_dk))
            {
                Debitorenstamm(path_dk, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_kr))
            {
                Kreditorenstamm(path_kr, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_bs))
            {
                // The second pass over the postings builds the actual postings. It uses the skip
                // list to move postings from collective accounts onto person accounts.
                Buchungen_Sachkonten_Only_Bsl4(path_bs, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                // Only called when postings were read.
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
        }

        //--------------
        // Datenimport
        //--------------

        private void DatenfelderErmitteln(
            string Analysedatei,
            ThirdPartyProvidersImport thirdPartyProvidersImport,
            Faktoren faktoren)
        {
            // All four maps start empty on every call, so columns from an earlier import do not
            // linger.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            var indexOriginalXml = "index.xml";
            var ListIndex = new List<string>();
            // Uses the first index.xml found below the import path. When there is none, the maps
            // stay empty and no message or field check happens.
            ListIndex = Directory
                .EnumerateFiles(faktoren.Path_Import, indexOriginalXml.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (ListIndex.Count > 0)
            {
                // DirectoryInfo on the file path, then Parent, yields the folder holding
                // index.xml.
                var file = new DirectoryInfo(ListIndex.First());
                file = file.Parent;
                if (File.Exists(Path.Combine(file.FullName, indexOriginalXml)))
                {
                    var xmlDoc = new XmlDocument();
                    try
                    {
                        xmlDoc.Load(Path.Combine(file.FullName, indexOriginalXml));

                        // For each Table whose URL names a known table, the columns listed under
                        // VariableLength are numbered from zero. The readers use these numbers as
                        // indexes into each split row.
                        var tabelElements = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode tE in tabelElements)
                        {
                            var nodeName = tE.SelectSingleNode("URL").InnerText;
                            // The URL is compared after lower-casing, so Debitor.txt matches too.
                            if (nodeName.ToLower().Equals("debitor.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    // For example, children named "Nr.", "Name" and "Bewegung
                                    // (MW)" become Nr at 0, Name at 1 and BewegungMW at 2. Dots
                                    // are removed before the lookup.
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            // Gives the movement column a fixed key that
                                            // Debitorenstamm and Kreditorenstamm look up.
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            // A child without a Name element is skipped without
                                            // advancing the index, so it takes no column position.
                                            continue;
                                        }

                                        // For a repeated name, the first position is kept, but the
                                        // index still advances so later columns stay aligned.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    // Moves on to the next Table once this one is mapped.
                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // This and the plural table name fill the same customer map. When
                            // several of these tables are present, positions from the first table
                            // win for shared names.
                            if (nodeName.ToLower().Equals("debito.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            if (nodeName.ToLower().Equals("debitoren.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // The vendor tables fill their own map with the same rules as the
                            // customer tables.
                            if (nodeName.ToLower().Equals("kreditor.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if (nodeName.ToLower().Equals("kredito.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if (nodeName.ToLower().Equals("kreditoren.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            if (df.Description.Equals("Bewegung (MW)"))
                                            {
                                                df.Feld = "BewegungMW";
                                                df.Description = "BewegungMW";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Ledger columns get no renaming. Sachkontenstamm looks up Nr, Name
                            // and Bewegung here.
                            if (nodeName.ToLower().Equals("sachkonto.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // The variant name with a space maps into the same ledger map.
                            if (nodeName.ToLower().Equals("sachkonto .txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Description, index);
                                        }

                                        index = index + 1;
                                    }

                                    continue;
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if (nodeName.ToLower().Equals("sachposten.txt"))
                            {
                                var validity = tE.SelectSingleNode("VariableLength");
                                try
                                {
                                    var index = 0;
                                    foreach (XmlNode child in validity.ChildNodes)
                                    {
                                        var df = new Datenfeld();
                                        try
                                        {
                                            df.Feld = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            df.Description = child.SelectSingleNode("Name").InnerText.Replace(".",
                                                string.Empty);
                                            // Truncated and spelled-out forms of the same two
                                            // columns get one key each. For example,
                                            // "MwSt-Produktbuchungsgruppe" and
                                            // "MwStProduktbuchungsg" both become
                                            // MwStProduktbuchungsgruppe.
                                            if (df.Description.Equals("GlobalerDimensionsco"))
                                            {
                                                df.Feld = "GlobalerDimensionscode1";
                                                df.Description = "GlobalerDimensionscode1";
                                            }
                                            else if (df.Description.Equals("Globaler Dimensionscode 1"))
                                            {
                                                df.Feld = "GlobalerDimensionscode1";
                                                df.Description = "GlobalerDimensionscode1";
                                            }
                                            else if (df.Description.Equals("MwStProduktbuchungsg"))
                                            {
                                                df.Feld = "MwStProduktbuchungsgruppe";
                                                df.Description = "MwStProduktbuchungsgruppe";
                                            }
                                            else if (df.Description.Equals("MwSt-Produktbuchungsgruppe"))
                                            {
                                                df.Feld = "MwStProduktbuchungsgruppe";
                                                df.Description = "MwStProduktbuchungsgruppe";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Duplicate names keep their first position, as for the
                                        // other tables.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(
                                                df.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(df.Description,
                                                index);
                                        }

                                        index = index + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After the message, the method still goes on to the field check below,
                        // which then finds the postings map empty and reports every required field
                        // as missing.
                        MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // Checks that the postings map holds the fields both postings readers depend on,
                // and collects one line per missing field into a single message.
                var boolian_Datum = true;
                var boolian_Transkation = true;
                var boolian_Herkunftsart = true;
                var boolian_Herkunft = true;
                var fehlermeldung = string.Empty;

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    boolian_Datum = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    boolian_Transkation = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => Transkationsnummer\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    boolian_Herkunftsart = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsart\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    boolian_Herkunft = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsnr\r\n";
                }

                // The last three checks share one flag. Any missing field among them, or among the
                // first three, brings up the message.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    boolian_Herkunft = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    boolian_Herkunft = false;
                    fehlermeldung += "\r\nBuchungen Sachkonten haben kein Feld => GlobalerDimensionscode1\r\n";
                }

                // For example, a table lacking Belegdatum and GlobalerDimensionscode1 produces one
                // message naming both. The import still continues.
                if (!boolian_Datum || !boolian_Transkation || !boolian_Herkunftsart || !boolian_Herkunft)
                {
                    MessageBox.Show(fehlermeldung + @"

Bitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.

Die Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.",
                        "Fehler bei der Bereitstellung der Daten",
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                ListIndex.Clear();
            }
        }

        /// <summary>
        /// First pass over the postings table. It keeps only posting lines that came from a
        /// customer or vendor, have neither a VAT product group nor a dimension code, and hit a
        /// ledger account rather than another person. These lines feed Verdichtungen2.
        /// </summary>
        private void Verdichtungen1(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are read with German number format, so "1.234,56" becomes 1234.56.
            var culture = CultureInfo.CreateSpecificCulture("de-DE");
            var liste = new List<Buchung>();
            var counter = 0;
            using (var reader = new StreamReader(path, encoding))
            {
                var line = reader.ReadLine();
                // Reading stops at the first empty line as well as at the end of the file. Rows
                // after a blank line are never seen.
                while (!string.IsNullOrEmpty(line))
                {
                    counter++;
                    var b = new Buchung();
                    string[] split;

                    // Parses the line as semicolon-separated with quoted fields. If that throws,
                    // it parses again without quote handling, so stray quotes do not lose the row.
                    try
                    {
                        var strReader = new StringReader(line);
                        using (var csvReader = new TextFieldParser(strReader))
                        {
                            csvReader.SetDelimiters(new[] { ";" });
                            csvReader.TextFieldType = FieldType.Delimited;
                            csvReader.HasFieldsEnclosedInQuotes = true;
                            split = csvReader.ReadFields();
                            csvReader.Dispose();
                        }

                        strReader.Dispose();
                        strReader = null;
                    }
                    catch (Exception)
                    {
                        var strReader = new StringReader(line);
                        using (var csvReader = new TextFieldParser(strReader))
                        {
                            csvReader.SetDelimiters(new[] { ";" });
                            csvReader.TextFieldType = FieldType.Delimited;
                            csvReader.HasFieldsEnclosedInQuotes = false;
                            split = csvReader.ReadFields();
                            csvReader.Dispose();
                        }

                        strReader.Dispose();
                        strReader = null;
                    }

                    try
                    {
                        // Without a Herkunftsart column, no line passes. A header row fails the
                        // customer/vendor test and is skipped.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart",
                                out var int_Value))
                        {
                            b.Herkunftskz = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue(
                                        "MwStProduktbuchungsgruppe", out int_Value))
                                {
                                    // Only used as a filter: lines with a VAT product group are
                                    // not collected.
                                    b.BU_FREIESFELD1 = split[int_Value].Replace("\"", "").Replace(";", "-")
                                        .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                    if (string.IsNullOrEmpty(b.BU_FREIESFELD1))
                                    {
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr",
                                                out int_Value))
                                        {
                                            // The person number that becomes the key of
                                            // Dict_Verdichtung, so it gets the same prefix and
                                            // normalising as the customer and vendor masters.
                                            b.AltGegenkonto = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                                .Replace("“", string.Empty).TrimEnd();
                                            // A numeric person number is normalised after the
                                            // prefix is added, as in the customer and vendor
                                            // masters. For example, "00123" with customer prefix 1
                                            // becomes "100123".
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (b.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                                }
                                            }

                                            if (double.TryParse(b.AltGegenkonto, out double D))
                                            {
                                                b.AltGegenkonto = D.ToString();
                                            }

                                            b.GEGENKONTO = b.AltGegenkonto;
                                            // With a chart change that is not standard, the number
                                            // is redirected through dictKrUmleitung when an entry
                                            // exists. AltGegenkonto keeps the unredirected number.
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(b.GEGENKONTO,
                                                        out string value))
                                                {
                                                    b.GEGENKONTO = value;
                                                }
                                            }

                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue(
                                                    "Transaktionsnr", out int_Value))
                                            {
                                                b.SortNumber = split[int_Value].Replace("\"", "")
                                                    .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue(
                                                        "GlobalerDimensionscode1",
                                                        out int_Value))
                                                {
                                                    b.BU_FREIESFELD2 = split[int_Value].Replace("\"", "")
                                                        .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                                                    // Lines with a dimension code are not collected.
                                                    if (string.IsNullOrEmpty(b.BU_FREIESFELD2))
                                                    {
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten
                                                                .TryGetValue("Gegenkontoart", out int_Value))
                                                        {
                                                            var TypGegenkonto = split[int_Value].Replace("\"", "")
                                                                .Replace(";", "-").Replace("„", string.Empty)
                                                                .Replace("“", string.Empty)
                                                                .TrimEnd();
                                                            // Person-to-person lines are not collected, because
                                                            // no ledger account can be derived from them.
                                                            if (TypGegenkonto.ToLower() != "debitor" &&
                                                                TypGegenkonto.ToLower() != "kreditor")
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten
                                                                    .TryGetValue("Sachkontonr", out int_Value))
                                                                {
                                                                    b.AltKonto = split[int_Value].Replace("\"", "")
                                                                        .Replace("„", string.Empty)
                                                                        .Replace("“", string.Empty)
                                                                        .TrimEnd();
                                                                    // A line without a ledger account number is skipped.
                                                                    if (string.IsNullOrEmpty(b.AltKonto))
                                                                    {
                                                                        line = reader.ReadLine();
                                                                        continue;
                                                                    }

                                                                    if (double.TryParse(b.AltKonto, out double result))
                                                                    {
                                                                        b.AltKonto = result.ToString();
                                                                    }

                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten
                                                                            .TryGetValue("Betrag",
                                                                                out int_Value))
                                                                    {
                                                                        // An amount that cannot be read as a German number
                                                                        // throws, and the catch below skips the line.
                                                                        b.BETRAG = Convert.ToDouble(
                                                                            split[int_Value].Replace("\"", "")
                                                                                .Replace("„", string.Empty)
                                                                                .Replace("“", string.Empty).TrimEnd(),
                                                                            culture);
                                                                        // Only lines that passed every filter and have a
                                                                        // Betrag column reach the list.
                                                                        liste.Add(b);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Lines from any other origin, such as ledger or bank postings,
                                // are skipped.
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Any failure on a line, such as a missing column, silently skips that
                        // line.
                        line = reader.ReadLine();
                        continue;
                    }

                    line = reader.ReadLine();
                }
            }

            // Hands the collected lines on. Verdichtungen2 fills the shared maps from them and
            // then empties the list.
            Verdichtungen2(liste, kontenrahmen_Alt);
        }

        /// <summary>
        /// For each transaction, picks one representative line. It records which ledger account the
        /// person is collected on, and marks that ledger account to be skipped when ledger balances
        /// and postings are read.
        /// </summary>
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Both maps are rebuilt from scratch, so skip accounts come only from this postings
            // file.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // Lines are grouped by transaction number, so all lines of one transaction compete for
            // a single representative.
            foreach (var items in list.GroupBy(b => b.SortNumber))
            {
                var count = items.Count();
                if (count == 0)
                {
                }
                else if (count == 1)
                {
                    // A single-line transaction is taken as it is.
                    var result = new Buchung();
                    result = items.First();
                    // Ledger accounts starting with 15, 177, 21 or 26 are never recorded. For
                    // example, a line on 1510 adds nothing.
                    if (!result.AltKonto.StartsWith("15") && !result.AltKonto.StartsWith("177") &&
                        !result.AltKonto.StartsWith("21") && !result.AltKonto.StartsWith("26"))
                    {
                        // The first transaction seen for a person fixes its collective account.
                        // Later transactions for the same person do not change it.
                        if (!Dict_Verdichtung.ContainsKey(result.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(result.AltGegenkonto, result.AltKonto);
                        }

                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(result.AltKonto))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(result.AltKonto, 0);
                        }
                    }
                }
                else
                {
                    // Several lines in one transaction are ordered by counter account number,
                    // highest first, then by absolute amount, largest first.
                    var list_Buchung = new List<Buchung>();
                    foreach (var items2 in items)
                    {
                        list_Buchung.Add(items2);
                    }

                    try
                    {
                        // For example, two lines with counter account 100123 on 8400 with -100 and
                        // on 1776 with -19 put the 8400 line first. Dict_Verdichtung then maps
                        // 100123 to 8400, and 8400 is marked to be skipped.
                        list_Buchung = list_Buchung.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO))
                            .ThenByDescending(b => Math.Abs(b.BETRAG)).ToList();
                    }
                    catch (Exception Ex)
                    {
                        // A non-numeric counter account makes the numeric sort throw, and the user
                        // decides how to go on.
                        switch (MessageBox.Show(Ex.Message + @"

Es sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?

OK = Nächster Datensatz

Abbrechen = Aufbereitung abbrechen",
                            "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                        {
                            case DialogResult.OK:
                                // OK skips only this transaction and goes on with the next one.
                                continue;

                            case DialogResult.Cancel:
                                // Cancel stops here, leaving both maps filled only up to this
                                // point.
                                return;
                        }
                    }

                    var result = new Buchung();
                    result = list_Buchung.First();
                    if (!result.AltKonto.StartsWith("15") && !result.AltKonto.StartsWith("177") &&
                        !result.AltKonto.StartsWith("21") && !result.AltKonto.StartsWith("26"))
                    {
                        if (!Dict_Verdichtung.ContainsKey(result.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(result.AltGegenkonto, result.AltKonto);
                        }

                        // For multi-line transactions, ledger accounts starting with 4 are
                        // recorded in Dict_Verdichtung but not skipped.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(result.AltKonto) &&
                            !result.AltKonto.StartsWith("4"))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(result.AltKonto, 0);
                        }
                    }
                }
            }

            list.Clear();
        }

        /// <summary>
        /// Reads the customer master rows into ListeStammDebitoren and, when a movement column
        /// exists, their balances into ListeSaldenDebitoren. The keys of the shared balance map are
        /// new account numbers.
        /// </summary>
        private void Debitorenstamm(
            string path,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Splits the table into field arrays. The positions from Dict_Debitoren index into
            // each array.
            var datensaetze = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);

            var counter = 0;
            foreach (var record in datensaetze)
            {
                var personenkonto = new Personenkonto();
                var saldo = new Saldo();
                counter++;
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without an Nr column, every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out int int_Value))
                    {
                        personenkonto.AltKonto =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                        // With prefixing on, the prefix is glued in front before normalising. For
                        // example, Nr "10045" with prefix 1 becomes "110045", while without a
                        // prefix "0045" becomes "45".
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        }

                        if (double.TryParse(personenkonto.AltKonto, out double result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }

                        // Converts to the new chart. A non-numeric result is listed for notice
                        // only when no chart change is active, and the row is skipped in both
                        // cases.
                        personenkonto.KONTO =
                            kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto,
                                faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }

                            continue;
                        }

                        // For example, KONTO 10045 with multiplier 10 becomes 100450. The range
                        // check below uses the multiplied number.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO =
                                Convert.ToString(
                                    Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // A number outside the customer range asks the user. OK lists the row for
                        // notice and goes on, and any other answer ends the method before the
                        // sorting at its end.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
                            Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }

                            return;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out int_Value))
                    {
                        personenkonto.KURZBEZ =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        // An empty name is replaced so the account is never created without a
                        // name.
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out int_Value))
                    {
                        personenkonto.BEZEICHNUNG2 =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out int_Value))
                    {
                        personenkonto.STRASSE =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out int_Value))
                    {
                        personenkonto.PLZ =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out int_Value))
                    {
                        personenkonto.ORT =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    // "DE" is shortened to "D" in LAND. A two-character code is also kept
                    // unchanged as the ISO code, so "DE" gives LAND "D" and LandIsoCode "DE",
                    // while "AT" gives "AT" in both.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out int_Value))
                    {
                        personenkonto.LAND =
                            record[int_Value].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        if (record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd().Length ==
                            2)
                        {
                            personenkonto.LandIsoCode =
                                record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                    .TrimEnd();
                        }
                    }

                    // The second spelling of the column overwrites the first when both are mapped.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out int_Value))
                    {
                        personenkonto.LAND =
                            record[int_Value].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        if (record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd().Length ==
                            2)
                        {
                            personenkonto.LandIsoCode =
                                record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                    .TrimEnd();
                        }
                    }


                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out int_Value))
                    {
                        personenkonto.TELEFON1 =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out int_Value))
                    {
                        personenkonto.EMAIL =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out int_Value))
                    {
                        personenkonto.USTID =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                    }

                    var verdichtung = string.Empty;

                    // The lookup works because Verdichtungen1 built its keys with the same prefix
                    // and normalising. Without a match, the collective account stays empty.
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
                    }

                    personenkonto.VERDICHTKONTO = verdichtung;

                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        // The collective account is converted as a ledger account and then
                        // extended. A non-numeric converter result throws here and ends in the row
                        // error dialog.
                        personenkonto.VERDICHTKONTO =
                            kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO,
                                faktoren.KrWechselAktiv);
                        personenkonto.VerdichtungskontoErweitern(
                            Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    personenkonto.TypKonto = "D";
                    // The master record is added before the balance step, so a failure while
                    // reading the balance still leaves the account in the master list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out int_Value))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;
                        // Parsed with the current culture and rounded to cents. A non-numeric
                        // movement throws into the row error dialog.
                        saldo.JahrBewegung =
                            Math.Round(Convert.ToDouble(record[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd()), 2);
                        // A negative movement is credit and a positive one debit. For example,
                        // -1234.56 gives JvkZHaben 1234.56 and EndSaldo -1234.56.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);


                        // The balance map is shared by ledger accounts, customers and vendors and
                        // is keyed by new account number, so a number that repeats is summed
                        // rather than listed twice.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            // For example, two rows ending on the same KONTO with 50 and -20 leave
                            // one list entry and a map value of 30.
                            var value = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value + saldo.EndSaldo;
                            // When the number was first entered by another reader, for example as
                            // a ledger account, it is not in this list. The amount then only
                            // raises the map total.
                            var s = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (s != null)
                            {
                                s.EbSoll += saldo.EbSoll;
                                s.EbHaben += saldo.EbHaben;
                                s.EbSaldo += saldo.EbSaldo;
                                s.JvkzSoll += saldo.JvkzSoll;
                                s.JvkZHaben += saldo.JvkZHaben;
                                s.EndSaldo += saldo.EndSaldo;
                                s.Soll01 += saldo.Soll01;
                                s.Soll02 += saldo.Soll02;
                                s.Soll03 += saldo.Soll03;
                                s.Soll04 += saldo.Soll04;
                                s.Soll05 += saldo.Soll05;
                                s.Soll06 += saldo.Soll06;
                                s.Soll07 += saldo.Soll07;
                                s.Soll08 += saldo.Soll08;
                                s.Soll09 += saldo.Soll09;
                                s.Soll10 += saldo.Soll10;
                                s.Soll11 += saldo.Soll11;
                                s.Soll12 += saldo.Soll12;
                                s.Soll13 += saldo.Soll13;
                                s.Soll14 += saldo.Soll14;
                                s.Haben01 += saldo.Haben01;
                                s.Haben02 += saldo.Haben02;
                                s.Haben03 += saldo.Haben03;
                                s.Haben04 += saldo.Haben04;
                                s.Haben05 += saldo.Haben05;
                                s.Haben06 += saldo.Haben06;
                                s.Haben07 += saldo.Haben07;
                                s.Haben08 += saldo.Haben08;
                                s.Haben09 += saldo.Haben09;
                                s.Haben10 += saldo.Haben10;
                                s.Haben11 += saldo.Haben11;
                                s.Haben12 += saldo.Haben12;
                                s.Haben13 += saldo.Haben13;
                                s.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception Ex)
                {
                    // OK skips the failing row and goes on. Any other answer stops the whole
                    // customer import without sorting.
                    if (personenkonto.ErrorResult(Ex, counter).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            datensaetze.Clear();

            // Sorted numerically by new account number. A failure sorting the master list is
            // swallowed and leaves it in file order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren
                    .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Same as the customer reader, with the vendor prefix, the vendor range, type K and a
        /// reversed movement sign.
        /// </summary>
        private void Kreditorenstamm(
            string path,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var datensaetze = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);

            var counter = 0;
            foreach (var record in datensaetze)
            {
                var personenkonto = new Personenkonto();
                var saldo = new Saldo();
                counter++;
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out int int_Value))
                    {
                        personenkonto.AltKonto =
                            record[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                .TrimEnd();
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // For example, Nr "4711" with prefix 7 becomes "74711" before
                            // normalising and conversion.
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;
                        }

                        if (double.TryParse(personenkonto.AltKonto, out double result))
                        {
                            personenkonto.AltKonto = result.ToString();
                        }

                        personenkonto.KONTO =
                            kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto,
                                faktoren.KrWechselAktiv);
                        if (!double.TryParse(personenkonto.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }

                            continue;
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO =
                                Convert.ToString(
                                    Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Uses the vendor range. Leaving through return here also skips the
                        // sorting below.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                            Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }

                            return;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out int_Value))
                    {
                        personenkonto.KURZBEZ =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out int_Value))
                    {
                        personenkonto.BEZEICHNUNG2 =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out int_Value))
                    {
                        personenkonto.STRASSE =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out int_Value))
                    {
                        personenkonto.PLZ =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out int_Value))
                    {
                        personenkonto.ORT =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out int_Value))
                    {
                        personenkonto.LAND =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("DE", "D")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode =
                                record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                    .Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out int_Value))
                    {
                        personenkonto.LAND =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("DE", "D")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        if (record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode =
                                record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                    .Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out int_Value))
                    {
                        personenkonto.TELEFON1 =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out int_Value))
                    {
                        personenkonto.EMAIL =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out int_Value))
                    {
                        personenkonto.USTID =
                            record[Convert.ToInt32(int_Value)].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                    }

                    var verdichtung = string.Empty;

                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
                    }

                    personenkonto.VERDICHTKONTO = verdichtung;

                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VERDICHTKONTO =
                            kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO,
                                faktoren.KrWechselAktiv);
                        personenkonto.VerdichtungskontoErweitern(
                            Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // Marks the record as a vendor, where the customer reader sets D.
                    personenkonto.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out int_Value))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;
                        // The file value is negated before the debit/credit split. So 500 becomes
                        // -500 and lands as credit 500, and -200 lands as debit 200.
                        saldo.JahrBewegung =
                            Math.Round(
                                Convert.ToDouble(record[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                    .Replace("“", string.Empty).TrimEnd()) * -1, 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            var value = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value + saldo.EndSaldo;
                            var s = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (s != null)
                            {
                                s.EbSoll += saldo.EbSoll;
                                s.EbHaben += saldo.EbHaben;
                                s.EbSaldo += saldo.EbSaldo;
                                s.JvkzSoll += saldo.JvkzSoll;
                                s.JvkZHaben += saldo.JvkZHaben;
                                s.EndSaldo += saldo.EndSaldo;
                                s.Soll01 += saldo.Soll01;
                                s.Soll02 += saldo.Soll02;
                                s.Soll03 += saldo.Soll03;
                                s.Soll04 += saldo.Soll04;
                                s.Soll05 += saldo.Soll05;
                                s.Soll06 += saldo.Soll06;
                                s.Soll07 += saldo.Soll07;
                                s.Soll08 += saldo.Soll08;
                                s.Soll09 += saldo.Soll09;
                                s.Soll10 += saldo.Soll10;
                                s.Soll11 += saldo.Soll11;
                                s.Soll12 += saldo.Soll12;
                                s.Soll13 += saldo.Soll13;
                                s.Soll14 += saldo.Soll14;
                                s.Haben01 += saldo.Haben01;
                                s.Haben02 += saldo.Haben02;
                                s.Haben03 += saldo.Haben03;
                                s.Haben04 += saldo.Haben04;
                                s.Haben05 += saldo.Haben05;
                                s.Haben06 += saldo.Haben06;
                                s.Haben07 += saldo.Haben07;
                                s.Haben08 += saldo.Haben08;
                                s.Haben09 += saldo.Haben09;
                                s.Haben10 += saldo.Haben10;
                                s.Haben11 += saldo.Haben11;
                                s.Haben12 += saldo.Haben12;
                                s.Haben13 += saldo.Haben13;
                                s.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception Ex)
                {
                    if (personenkonto.ErrorResult(Ex, counter).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            datensaetze.Clear();
            // Sorted like the customer lists, with master sorting failures swallowed.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren
                    .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Reads ledger accounts into ListeStammSachkonten, splits dotted numbers into
        /// sub-accounts, and stores movements as balances unless the account is on the skip list
        /// from Verdichtungen2.
        /// </summary>
        private void Sachkontenstamm(
            string path,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listSachkonten = new List<Sachkonto>();
            var datensaetze = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var counter = 0;
            foreach (var record in datensaetze)
            {
                counter++;
                var sachkonten = new Sachkonto();
                var unterkonten = new Unterkonto();
                var saldo = new Saldo();
                try
                {
                    // Total and heading rows are dropped by their second, third or fourth field. A
                    // row with fewer than two fields throws into the row error dialog.
                    if (record[1].Replace("\"", "").ToLower().Contains("summe"))
                    {
                        continue;
                    }

                    if (record.Length > 2)
                    {
                        if (record[2].Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }

                        if (record[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                        {
                            continue;
                        }

                        if (record[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                        {
                            continue;
                        }

                        if (record[2].Replace("\"", "").ToLower().Contains("von-summe"))
                        {
                            continue;
                        }
                    }

                    // The fourth field is checked for the umlaut spelling "überschrift", where the
                    // third field is checked for "ueberschrift".
                    if (record.Length > 3)
                    {
                        if (record[3].Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }

                    sachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Without an Nr column, every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int int_Value))
                    {
                        sachkonten.AltKonto = record[int_Value].Replace("\"", "")
                            .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().ToString();
                        if (double.TryParse(sachkonten.AltKonto, out double result))
                        {
                            sachkonten.AltKonto = result.ToString();
                        }

                        // A non-numeric converter result is listed for notice only without a chart
                        // change, and is skipped either way.
                        sachkonten.KONTO =
                            kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonten.AltKonto,
                                faktoren.KrWechselAktiv);
                        if (!double.TryParse(sachkonten.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonten);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        // Accounts that the converter maps to 0 are dropped.
                        if (sachkonten.KONTO == "0")
                        {
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int_Value))
                    {
                        sachkonten.KURZBEZ = record[Convert.ToInt32(int_Value)].Replace("\"", "")
                            .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        sachkonten.BEZEICHNUNG = record[Convert.ToInt32(int_Value)].Replace("\"", "")
                            .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // When the converted number holds a dot, for example "1200.5", 1200 becomes
                    // the main account. The part after the dot is passed as the sub-account number
                    // along with the original name, and the main account's names are then cleared.
                    var StringList = sachkonten.KONTO.Split('.');
                    if (StringList.Length > 1)
                    {
                        sachkonten.KONTO = StringList[0];
                        unterkonten.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                            faktoren.Wj_Beginn, StringList[1], sachkonten.BEZEICHNUNG, StringList[0]);
                        sachkonten.KURZBEZ = "";
                        sachkonten.BEZEICHNUNG = "";
                    }

                    // Checks again after the split, since the main part itself may still be
                    // non-numeric.
                    if (!double.TryParse(sachkonten.KONTO, out _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonten);
                        }

                        continue;
                    }

                    sachkonten.Sachkonto_Nummern_Erweitern(sachkonten, faktoren);
                    // Account 9007, as it stands after extension, gets fixed type values.
                    if (sachkonten.KONTO == "9007")
                    {
                        sachkonten.KONTENART = "0";
                        sachkonten.SATZART = "KA";
                    }

                    listSachkonten.Add(sachkonten);
                    // Only a sub-account whose SATZARTUKTO came out as "UK" is stored. For rows
                    // without a dot, the fresh object is left as constructed.
                    if (unterkonten.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonten);
                    }

                    // Balances are only read when a Bewegung column exists.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out int_Value))
                    {
                        saldo.AltKonto = sachkonten.AltKonto;

                        var skip = false;
                        // A numeric old number is checked in Int64 form and any other number as it
                        // is.
                        if (double.TryParse(saldo.AltKonto, out _))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        // A skip account keeps its master record but gets no balance, because its
                        // postings move to person accounts.
                        if (skip)
                        {
                            continue;
                        }

                        saldo.KONTO = sachkonten.KONTO;
                        saldo.BEZEICHNUNG = sachkonten.KURZBEZ;
                        // Parsed with the current culture and rounded to cents, then split into
                        // debit and credit as for customers.
                        saldo.JahrBewegung =
                            Math.Round(Convert.ToDouble(record[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd()), 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                        saldo.EndSaldo = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            var value = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value + saldo.EndSaldo;
                            var s = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (s != null)
                            {
                                s.EbSoll += saldo.EbSoll;
                                s.EbHaben += saldo.EbHaben;
                                s.EbSaldo += saldo.EbSaldo;
                                s.JvkzSoll += saldo.JvkzSoll;
                                s.JvkZHaben += saldo.JvkZHaben;
                                s.EndSaldo += saldo.EndSaldo;
                                s.Soll01 += saldo.Soll01;
                                s.Soll02 += saldo.Soll02;
                                s.Soll03 += saldo.Soll03;
                                s.Soll04 += saldo.Soll04;
                                s.Soll05 += saldo.Soll05;
                                s.Soll06 += saldo.Soll06;
                                s.Soll07 += saldo.Soll07;
                                s.Soll08 += saldo.Soll08;
                                s.Soll09 += saldo.Soll09;
                                s.Soll10 += saldo.Soll10;
                                s.Soll11 += saldo.Soll11;
                                s.Soll12 += saldo.Soll12;
                                s.Soll13 += saldo.Soll13;
                                s.Soll14 += saldo.Soll14;
                                s.Haben01 += saldo.Haben01;
                                s.Haben02 += saldo.Haben02;
                                s.Haben03 += saldo.Haben03;
                                s.Haben04 += saldo.Haben04;
                                s.Haben05 += saldo.Haben05;
                                s.Haben06 += saldo.Haben06;
                                s.Haben07 += saldo.Haben07;
                                s.Haben08 += saldo.Haben08;
                                s.Haben09 += saldo.Haben09;
                                s.Haben10 += saldo.Haben10;
                                s.Haben11 += saldo.Haben11;
                                s.Haben12 += saldo.Haben12;
                                s.Haben13 += saldo.Haben13;
                                s.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception Ex)
                {
                    if (sachkonten.ErrorResult(Ex, counter).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            // Several rows ending on the same new number keep only the first one read.
            foreach (var items in listSachkonten.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(items.First());
            }

            listSachkonten.Clear();
            datensaetze.Clear();

            // Master, sub-account and balance lists are sorted numerically. Sub-accounts are
            // ordered by main account, then by sub-account number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten
                .OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Second pass over the postings table. It turns each usable line into a posting with
        /// converted account, counter account, dates, texts and amount, then hands the whole list
        /// to Buchungen_Einzeln_BSL4.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(
            string path,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listBuchungen = new List<Buchung>();

            var culture = CultureInfo.CreateSpecificCulture("de-DE");
            var counter = 0;
            using (var reader = new StreamReader(path, encoding))
            {
                var line = reader.ReadLine();
                // As in the first pass, reading stops at the first empty line.
                while (!string.IsNullOrEmpty(line))
                {
                    counter++;
                    var b = new Buchung();
                    var unterkonto = new Unterkonto();
                    string[] split;
                    var PersonenKonto = string.Empty;
                    b.BU_FREIESFELD11 = string.Empty;

                    // Same two-step parse as in Verdichtungen1: with quote handling first, then
                    // without.
                    try
                    {
                        var strReader = new StringReader(line);
                        using (var csvReader = new TextFieldParser(strReader))
                        {
                            csvReader.SetDelimiters(new[] { ";" });
                            csvReader.TextFieldType = FieldType.Delimited;
                            csvReader.HasFieldsEnclosedInQuotes = true;
                            split = csvReader.ReadFields();
                            csvReader.Dispose();
                        }

                        strReader.Dispose();
                        strReader = null;
                    }
                    catch (Exception)
                    {
                        var strReader = new StringReader(line);
                        using (var csvReader = new TextFieldParser(strReader))
                        {
                            csvReader.SetDelimiters(new[] { ";" });
                            csvReader.TextFieldType = FieldType.Delimited;
                            csvReader.HasFieldsEnclosedInQuotes = false;
                            split = csvReader.ReadFields();
                            csvReader.Dispose();
                        }

                        strReader.Dispose();
                        strReader = null;
                    }

                    try
                    {
                        b.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // The counter account type is kept for the prefix decision below. Lines
                        // whose counter account type is Anlage are dropped.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart",
                                out int int_Value))
                        {
                            b.BU_FREIESFELD13 = split[int_Value].Replace("\"", "").Replace(";", "-")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (b.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum",
                                out int_Value))
                        {
                            // Parsed with the current culture after BuchungsDatumTag_Pruefung.
                            // Under German settings, "05.03.2023" becomes "5.03.2023": the month
                            // is padded, the day is not. A text that does not parse as a date,
                            // such as a header row, drops the line.
                            b.BUCHUNGSDATUMTAG =
                                split[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                    .TrimEnd();
                            b.BuchungsDatumTag_Pruefung(b.BUCHUNGSDATUMTAG, faktoren);
                            if (DateTime.TryParse(b.BUCHUNGSDATUMTAG, out DateTime D))
                            {
                                var day = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Day + ".";
                                var month = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Month + ".";
                                if (month.Length == 2)
                                {
                                    month = "0" + month;
                                }

                                var year = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Year.ToString();
                                b.BUCHUNGSDATUMTAG = day + month + year;
                                // The fiscal month is counted from Wj_Beginn. The calendar month
                                // and year are kept separately.
                                b.WjMonat =
                                    faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, b.BUCHUNGSDATUMTAG);
                                b.KaldenderJahrMonat = DateTime.Parse(b.BUCHUNGSDATUMTAG).Month.ToString();
                                b.KaldenderJahrJahr = DateTime.Parse(b.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart",
                                out int_Value))
                        {
                            b.Herkunftskz = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr",
                                out int_Value))
                        {
                            // For lines from a customer or vendor, the person number with its
                            // prefix is kept. It replaces the ledger account when that account is
                            // a skip account.
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                PersonenKonto = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                    .Replace("“", string.Empty).TrimEnd();
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (b.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        PersonenKonto = faktoren.Praefix_Debitor + PersonenKonto;
                                    }
                                    else
                                    {
                                        PersonenKonto = faktoren.Praefix_Kreditor + PersonenKonto;
                                    }
                                }
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr",
                                out int_Value))
                        {
                            // The transaction number. Later a date suffix is appended to it, after
                            // it has been copied into BELEGNR2.
                            b.SortNumber = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out int_Value))
                        {
                            b.BU_FREIESFELD12 = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                        }

                        // A line needs a ledger account number. Without the column, or with an
                        // empty value, it is dropped.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr",
                                out int_Value))
                        {
                            b.AltKonto = split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                .Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(b.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            if (double.TryParse(b.AltKonto, out double result))
                            {
                                b.AltKonto = result.ToString();
                            }

                            // A ledger account on the skip list from Verdichtungen2 is replaced by
                            // the person account of the line. For example, a line on a skipped
                            // account from Debitor 10045 with prefix 1 is booked on 110045.
                            var skip = false;
                            if (double.TryParse(b.AltKonto, out _))
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(b.AltKonto).ToString());
                            }
                            else
                            {
                                skip = kontenrahmen_Alt.SkipKonto_Check(b.AltKonto);
                            }

                            if (skip)
                            {
                                if (!string.IsNullOrEmpty(PersonenKonto))
                                {
                                    b.AltKonto = PersonenKonto;
                                    b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                    if (!b.Abgelehnt)
                                    {
                                    }
                                    else
                                    {
                                        // A line whose account was rejected by Ermitteln_Konto is
                                        // listed for notice and dropped.
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                        line = reader.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    // A skip-account line with no customer or vendor origin has no
                                    // person account to move to, so it is dropped.
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (!b.Abgelehnt)
                                {
                                }
                                else
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        // Day and month are both padded. For example, "5.3.2023" becomes
                        // "05.03.2023". A text that does not parse as a date drops the line.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum",
                                out int_Value))
                        {
                            b.BELEGDATUM =
                                split[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                    .TrimEnd();
                            if (!DateTime.TryParse(b.BELEGDATUM, out DateTime D))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            var day = Convert.ToDateTime(b.BELEGDATUM).Day + ".";
                            if (day.Length == 2)
                            {
                                day = "0" + day;
                            }

                            var month = Convert.ToDateTime(b.BELEGDATUM).Month + ".";
                            if (month.Length == 2)
                            {
                                month = "0" + month;
                            }

                            var year = Convert.ToDateTime(b.BELEGDATUM).Year.ToString();
                            b.BELEGDATUM = day + month + year;
                            b.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(b.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out int_Value))
                        {
                            b.BELEGNR = split[int_Value].Replace("\"", "").Replace(";", "-")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten
                            .TryGetValue("ExterneBelegnummer", out int_Value))
                        {
                            b.BELEGNR2 = split[int_Value].Replace("\"", "").Replace(";", "-")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // BELEGNR2 always ends up as SortNumber as it stands here, which is the
                        // transaction number before the date suffix is added.
                        b.BELEGNR2 = b.SortNumber;


                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung",
                                out int_Value))
                        {
                            b.BUCHUNGSTEXT = split[int_Value].Replace("\"", "").Replace(";", "-")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr",
                                out int_Value))
                        {
                            // "DIVERSE" and empty values become 0. Customer and vendor counter
                            // accounts get their prefix. For example, Gegenkontonr "4711" of type
                            // Kreditor with prefix 7 becomes "74711" before normalising.
                            b.AltGegenkonto = split[int_Value].Replace("\"", "").Replace("DIVERSE", "0")
                                .Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            if (string.IsNullOrEmpty(b.AltGegenkonto))
                            {
                                b.AltGegenkonto = "0";
                            }

                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (b.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                }
                                else if (b.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                }
                            }

                            if (double.TryParse(b.AltGegenkonto, out double D))
                            {
                                b.AltGegenkonto = D.ToString();
                            }

                            b.GEGENKONTO = b.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // When the counter account is rejected, it is copied into AltKonto and
                            // KONTO so the notice list shows the rejected number. The line is then
                            // dropped.
                            if (b.Abgelehnt)
                            {
                                b.AltKonto = b.AltGegenkonto;
                                b.KONTO = b.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        // A counter account that comes out as 1 is replaced by 1500.
                        if (b.GEGENKONTO.Equals("1"))
                        {
                            b.GEGENKONTO = "1500";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung",
                                out int_Value))
                        {
                            b.BU_FREIESFELD11 =
                                split[int_Value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty)
                                    .TrimEnd();
                        }

                        // Debit and credit columns are read with German number format. A Betrag
                        // column, when mapped, takes precedence; otherwise the amount is debit
                        // minus credit, for example 100 minus 0 gives 100.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag",
                                out int_Value))
                        {
                            b.BetragSoll =
                                Convert.ToDouble(
                                    split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                        .Replace("“", string.Empty)
                                        .TrimEnd(),
                                    culture);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag",
                                out int_Value))
                        {
                            b.BetragHaben =
                                Convert.ToDouble(
                                    split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                        .Replace("“", string.Empty)
                                        .TrimEnd(),
                                    culture);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out int_Value))
                        {
                            b.BETRAG =
                                Convert.ToDouble(
                                    split[int_Value].Replace("\"", "").Replace("„", string.Empty)
                                        .Replace("“", string.Empty)
                                        .TrimEnd(),
                                    culture);
                        }
                        else
                        {
                            b.BETRAG = Math.Round(b.BetragSoll - b.BetragHaben, 2);
                        }

                        // A posting that touches one of the three balance-carryforward accounts
                        // gets key 7, and its amount is also kept as the carryforward amount. All
                        // other postings get key 4. A non-numeric account throws into the row
                        // error dialog.
                        if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
                            Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                                 Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                                 Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else
                        {
                            b.BUCHUNGSSL = "4";
                        }

                        // Makes the sort key unique per transaction and date. For example, "4711"
                        // booked on "5.03.2023" becomes "4711_5.03.2023".
                        b.SortNumber = b.SortNumber + "_" + b.BUCHUNGSDATUMTAG;

                        listBuchungen.Add(b);
                    }
                    catch (Exception Ex)
                    {
                        // OK skips the failing line and goes on.
                        if (b.ErrorResult(Ex, counter).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }

                        // Any other answer ends the method before the hand-over, so none of the
                        // postings read so far are passed on.
                        return;
                    }

                    line = reader.ReadLine();
                }
            }

            // Only lines that passed every step reach the hand-over.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(listBuchungen, faktoren);
        }

        #endregion
    }
}
