/*
 * Reads a bookkeeping export made of an index.xml plus konto, debi, kredi, buch and ebuch CSV
 * files, and turns it into client master data, ledger accounts, sub-accounts, debtors, creditors
 * and bookings. MandantenstammAusWirtschaftsjahr reads the client's name, location, fiscal-year
 * dates and account-number lengths from the export folder. DatenEinlesen later finds the CSV files
 * and calls one reader per file. DatenfelderErmitteln has to run before any reader, because it
 * maps each column name in index.xml to the column position the readers use to index CSV rows.
 * Buchungen_Ebuch has to run before Buchungen_Journal on the same instance, since the journal pass
 * groups the ebuch lines held in listEbuchungen by booking number.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Resources;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Globalization;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The fixed true/false properties below are this provider's answers to the interface. Only
    /// Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren and Sachkonten are both enabled and
    /// checked, Mandant is checked but not enabled, and every prefix option is off with zero
    /// values. The settable properties and encoding are the only state a caller can change.
    /// </summary>
    public class BauAv : IThirdPartyProvider
    {
        /// <summary>
        /// Maps each ebuch.csv column name from index.xml to its zero-based position.
        /// DatenfelderErmitteln rebuilds it on every call and only Buchungen_Ebuch reads it, while
        /// the other four maps are kept on ThirdPartyProvidersImport.
        /// </summary>
        private Dictionary<string, int> Dict_EBuchungen { get; set; }
        /// <summary>
        /// Carries the accepted ebuch.csv lines from Buchungen_Ebuch, which creates it, to
        /// Buchungen_Journal, which groups it by SortNumber and then clears it. It stays null until
        /// Buchungen_Ebuch has run on this instance.
        /// </summary>
        private List<Buchung> listEbuchungen { get; set; }
        public string Aufbereitungsart => "Automatikbuchung";
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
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
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;
        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => false;
        public bool skipKonten_Standard => true;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// This class does not override ToString, so the value is the full type name, and the
        /// Split('.').Last() calls below reduce it to "BauAv" for messages and for mfw.Provider.
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Returns true only when the given file list holds all four export files. Names are
        /// lowered first, so case does not matter. The three CSV names only have to be contained in
        /// a file name, so for example a file named "ebuch.csv" alone also passes the buch.csv
        /// test. index.xml has to match exactly.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var FILE_KONTO = "konto.csv";
            var FILE_BUCHUNGEN = "buch.csv";
            var FILE_STEUERSCHLUESSEL = "umst.csv";
            var FILE_INDEX = "index.xml";

            var FileExistsKonto = false;
            var FileExistsBuchungen = false;
            var FileExistsSteuerschluessel = false;
            var FileExistsindexXml = false;

            foreach (var file in FremdanbieterInfos)
            {
                var fileInfo = new FileInfo(file);

                if (fileInfo.Name.ToLower().Contains(FILE_BUCHUNGEN))
                    FileExistsBuchungen = true;

                if (fileInfo.Name.ToLower().Contains(FILE_KONTO))
                    FileExistsKonto = true;

                if (fileInfo.Name.ToLower().Contains(FILE_STEUERSCHLUESSEL))
                    FileExistsSteuerschluessel = true;

                if (fileInfo.Name.ToLower().Equals(FILE_INDEX))
                    FileExistsindexXml = true;
            }

            return FileExistsBuchungen && FileExistsKonto && FileExistsSteuerschluessel && FileExistsindexXml;
        }

        /// <summary>
        /// The single provider name that SetControls accepts.
        /// </summary>
        public List<string> EmbeddedProvider() => new List<string>() { "bauAV" };

        /// <summary>
        /// Returns true only when ProviderName equals "bauAV" exactly, with the same casing,
        /// because == on strings compares ordinally.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var gefunden = false;

            foreach (var embProv in EmbeddedProvider())
            {
                if (embProv == ProviderName)
                {
                    gefunden = true;
                    break;
                }
            }
            return gefunden;
        }

        /// <summary>
        /// Builds a list holding one client master record for the export under PathZeitraum, with
        /// every step writing into the same mfw object. Every early exit also returns a one-element
        /// list, whose Mandantennummer is empty and whose Result is false, so callers tell failure
        /// from success by those fields and not by an empty list.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var ListMandant = new List<Mandantenstamm>();

            FileInfo fileInfo;

            var analyse = new Analyse();
            var mfw = new Mandantenstamm();

            #region Checks
            // Only a manual detection runs FremdanbieterCheckManuell, and that check decides
            // mfw.Result. Any other ErkennungArt treats the folder as already accepted.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mfw);
            else
                mfw.Result = true;

            // When the manual check fails and ErrorResult answers "OK", the empty record is
            // returned at once. Any other answer skips the whole else block, reaches the
            // dtb_mandant2.csv step and returns mfw as it stands.
            if (!mfw.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mfw.Mandantennummer = string.Empty;
                    ListMandant.Add(mfw);
                    return ListMandant;
                }
            }
            else
            {
                var atvIndex = new List<string>();
                // Searches all sub-folders. More than one index.xml means several exports lie
                // below this folder, and the method refuses them with a count message.
                atvIndex = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

                if (atvIndex.Count > 1)
                {
                    mfw.Error_AnzahlJahre_Result(atvIndex.Count, NameDerKlasse.Split('.').Last());
                    atvIndex.Clear();

                    mfw.Mandantennummer = string.Empty;
                    mfw.Result = false;

                    ListMandant.Add(mfw);

                    return ListMandant;
                }
                #endregion

                // Replaces the passed Faktoren with a fresh local instance, so the caller's object
                // is not changed. The instance only carries Path_Import into DatenfelderErmitteln,
                // which fills the column maps on thirdPartyProvidersImport that the account
                // section below needs.
                faktoren = new Faktoren();
                var thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                // Only these two file names feed the personal-account length detection further
                // down.
                var personalAccountFile = "debi.csv";
                var naturalPersonAccountFile = "kredi.csv";

                #region Mandanten Stammdaten
                // Reads the client name and location from the DataSupplier elements. This loop has
                // no try, so a missing or unreadable index.xml, or a DataSupplier without a
                // Location, ends the whole method with an exception.
                foreach (var indexFile in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                {
                    fileInfo = new FileInfo(indexFile);
                    var jahr = fileInfo.Directory.Name;

                    var strMandName = new List<string>();

                    var xDocument = new XmlDocument();
                    // Setting XmlResolver to null keeps the loader from resolving external DTDs or
                    // entities referenced by the index file.
                    xDocument.XmlResolver = null;
                    xDocument.Load(fileInfo.FullName);

                    // GetElementsByTagName finds DataSupplier elements at any depth below the
                    // root.
                    var xnlNameLocation = xDocument.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (var i = 0; i < xnlNameLocation.Count; i++)
                        strMandName.Add(xnlNameLocation[i].InnerXml.Replace("/", ""));

                    // Removing every "/" turns closing tags into opening ones, and the split then
                    // yields the text between the markers. For InnerXml
                    // <Name>N</Name><Location>L</Location><Comment>C</Comment> the parts are "",
                    // "N", "", "L", "", "C", "", so index 1 is the name and index 3 the location.
                    // A "/" inside the name or location is dropped as well, and the elements must
                    // come in this order.
                    for (var x = 0; x < strMandName.Count; x++)
                    {
                        var stringSeparators = new[] { "<Name>", "<Location>", "<Comment>" };
                        var mandant = strMandName[x].Split(stringSeparators, StringSplitOptions.None);

                        // InnerXml keeps entities escaped, so an ampersand arrives as &amp; and is
                        // written out as the word "und". When there are several DataSupplier
                        // elements, the last one wins.
                        var name1 = mandant[1].Replace("&amp;", "und");
                        var ort = mandant[3];

                        mfw.Name1 = name1;
                        mfw.Kurzbezeichnung = name1;
                        mfw.Ort = ort;

                        mfw.PathOriginalFibu = fileInfo.DirectoryName;
                        mfw.Provider = NameDerKlasse.Split('.').Last();
                    }
                }
                #endregion

                #region Jahre, Mandanten Daten
                // Second pass over the same index files. It collects the table URLs, reads the
                // first validity period it finds and turns it into the fiscal-year begin and end
                // fields. An exception outside the inner catches is shown in a message box, and
                // the method then goes on with the account section.
                try
                {
                    foreach (var indexFile in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        var dir = new List<string>();
                        fileInfo = new FileInfo(indexFile);
                        mfw.PathOriginalFibu = fileInfo.DirectoryName;

                        var doc = new XmlDocument();
                        doc.XmlResolver = null;
                        // A load failure here is swallowed and leaves dir empty, so no period is
                        // found. The second load below then throws into the outer catch.
                        try
                        {
                            doc.Load(fileInfo.FullName);

                            var xnlUrls = doc.DocumentElement.GetElementsByTagName("URL");
                            for (var index = 0; index <= xnlUrls.Count - 1; index++)
                                dir.Add(xnlUrls[index].InnerXml);

                            // The sort decides whose period is used, because only the first period
                            // collected is kept below.
                            dir = dir.OrderBy(q => q).ToList();
                        }
                        catch (Exception) { }

                        var zr = new Zeitraum();
                        var Zeitraume = new List<Zeitraum>();

                        var doc1 = new XmlDocument();
                        doc1.XmlResolver = null;
                        doc1.Load(fileInfo.FullName);

                        var xmlNodeValUrl = doc1.DocumentElement.SelectNodes("//Media//Table");

                        try
                        {
                            // For each URL in sorted order, every Media/Table node with that URL
                            // is searched for a Validity child holding both From and To. The first
                            // such child yields one Zeitraum, and children without those elements
                            // are skipped. A table without Validity throws and is passed over by
                            // the empty catch.
                            for (var y = 0; y < dir.Count; y++)
                            {
                                foreach (XmlNode node in xmlNodeValUrl)
                                {
                                    if (node.SelectSingleNode("URL").InnerText == dir[y])
                                    {
                                        var xmlNode = node.SelectSingleNode("Validity");

                                        try
                                        {
                                            foreach (XmlNode node2 in xmlNode.ChildNodes)
                                            {
                                                zr = new Zeitraum { Datei = dir[y] };
                                                try
                                                {
                                                    zr.Anfang = node2.SelectSingleNode("From").InnerText;
                                                    zr.Ende = node2.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception) { continue; }

                                                Zeitraume.Add(zr);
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
                        catch (Exception)
                        {
                        }

                        var liste = new List<string>();

                        // Only the first collected period is used, so the fiscal year comes from
                        // the first table URL in sorted order that has a validity range.
                        if (Zeitraume.Count > 0)
                        {
                            foreach (var zeit in Zeitraume)
                            {
                                liste.Add(zeit.Anfang + ";" + zeit.Ende);
                                break;
                            }

                            var start = liste[0].Split(';');
                            // In a custom format "/" stands for the culture's date separator,
                            // which is "." for de-DE, so "dd/MM/yyyy" accepts values shaped
                            // dd.MM.yyyy. The other entries cover date-time variants. Only the
                            // begin value is tested, and the end value is cut with the same
                            // positions.
                            string[] datumFormate = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };

                            if (DateTime.TryParseExact(start[0], datumFormate, new CultureInfo("de-DE"), DateTimeStyles.None, out var _))
                            {
                                // For a dd.MM.yyyy value, characters 0-1 give the day, 3-4 the
                                // month and 6-9 the year. WjBeginn and WjEnde keep the original
                                // strings, and Jahr is the begin year.
                                mfw.WjBeginn = start[0];
                                mfw.WjBeginnTag = start[0].Substring(0, 2);
                                mfw.WjBeginnMonat = start[0].Substring(3, 2);
                                mfw.WjBeginnJahr = start[0].Substring(6, 4);
                                mfw.Jahr = mfw.WjBeginnJahr;
                                mfw.WjEnde = start[1];
                                mfw.WjEndeTag = start[1].Substring(0, 2);
                                mfw.WjEndeMonat = start[1].Substring(3, 2);
                                mfw.WjEndeJahr = start[1].Substring(6, 4);
                            }
                            else
                            {
                                // A value the formats reject is read as a compact yyyyMMdd string:
                                // characters 0-3 are the year, 4-5 the month and 6-7 the day, and
                                // WjBeginn and WjEnde are rebuilt as dd.MM.yyyy. A value shorter
                                // than eight characters makes Substring throw into the outer
                                // catch.
                                mfw.WjBeginnTag = start[0].Substring(6, 2);
                                mfw.WjBeginnMonat = start[0].Substring(4, 2);
                                mfw.WjBeginnJahr = start[0].Substring(0, 4);
                                mfw.Jahr = mfw.WjBeginnJahr;
                                mfw.WjBeginn = mfw.WjBeginnTag + "." + mfw.WjBeginnMonat + "." + mfw.WjBeginnJahr;

                                mfw.WjEndeTag = start[1].Substring(6, 2);
                                mfw.WjEndeMonat = start[1].Substring(4, 2);
                                mfw.WjEndeJahr = start[1].Substring(0, 4);
                                mfw.WjEnde = mfw.WjEndeTag + "." + mfw.WjEndeMonat + "." + mfw.WjEndeJahr;

                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, @"Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                #endregion

                #region Weitere Angaben: Sachkonten, Debitoren, Kreditoren und Steuern
                // Finds the numbers of several specific ledger accounts and measures ledger and
                // personal account numbers. Any exception in this block is swallowed, for example
                // a non-numeric number in Convert.ToInt64 or a row with too few columns. The
                // method then goes on to the dtb_mandant2.csv step with whatever was set so far.
                try
                {
                    var filesKonto = new List<string>();
                    var allLinesKonto = new List<string>();

                    #region Sachkonten

                    // Uses only the first konto.csv found in any sub-folder. Without one,
                    // SkrParameter is not called and the ledger-account fields stay unset.
                    filesKonto = Directory.EnumerateFiles(PathZeitraum, "konto.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (filesKonto.Count > 0)
                    {
                        // kontoNummernBank ends up as the column position of BEZEICHNUNG and
                        // KontoAnzahl as that of NUMMER, both taken from the map built by
                        // DatenfelderErmitteln. When those entries are absent, the positions fall
                        // back to 1 and 0.
                        var kontoNummernBank = 1;
                        var KontoAnzahl = 0;

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZEICHNUNG", out var indexBez))
                        { kontoNummernBank = indexBez; }
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NUMMER", out var indexnum))
                        { KontoAnzahl = indexnum; }

                        var konto1799 = string.Empty;
                        var konto1301 = string.Empty;
                        var kontoGegenkonto = string.Empty;
                        var kontoEbilkonto = string.Empty;
                        var kontoEbilkontoName = string.Empty;
                        var kontoGewinn = string.Empty;
                        var kontoVerlust = string.Empty;
                        // Read as UTF-8, whereas the import readers decode with the encoding
                        // property.
                        allLinesKonto = File.ReadAllLines(filesKonto[0], Encoding.UTF8).ToList();
                        // Each of the following loops scans the data rows from index 1, past the
                        // header, for the first row whose label starts with a fixed prefix. The
                        // label is compared with straight and German quotes removed and in lower
                        // case. A row is accepted only if the fixed columns 1 and 2 contain
                        // neither "summe" nor "ueberschrift". Otherwise the search goes on. When
                        // no row matches, the variable stays empty.
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    konto1799 = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    // The round trip through Int64 drops leading zeros, so "01200"
                                    // becomes "1200". A non-numeric number throws and ends the
                                    // whole block through the outer catch.
                                    konto1799 = Convert.ToString(Convert.ToInt64(konto1799));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                   !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                     !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                       !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                         !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    konto1301 = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    konto1301 = Convert.ToString(Convert.ToInt64(konto1301));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoGegenkonto = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoGegenkonto = Convert.ToString(Convert.ToInt64(kontoGegenkonto));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoEbilkonto = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoEbilkonto = Convert.ToString(Convert.ToInt64(kontoEbilkonto));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("entgelt erworb konz"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoGewinn = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoGewinn = Convert.ToString(Convert.ToInt64(kontoGewinn));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            // This loop also writes kontoGewinn, so when both this prefix and
                            // "entgelt erworb konz" are found, this later result is the one passed
                            // to SkrParameter.
                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("edv-software"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                       !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                            !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoGewinn = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoGewinn = Convert.ToString(Convert.ToInt64(kontoGewinn));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("bilanzeroeffnungskonto"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                  !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoVerlust = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoVerlust = Convert.ToString(Convert.ToInt64(kontoVerlust));
                                    break;
                                }
                            }
                        }
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var split = allLinesKonto[i].Split(';');

                            if (split.ElementAt(kontoNummernBank).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("verbdlk lul"))
                            {
                                if (!split.ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                    !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") &&
                                      !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") &&
                                        !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") &&
                                          !split.ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    kontoEbilkontoName = split.ElementAt(KontoAnzahl).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kontoEbilkontoName = Convert.ToString(Convert.ToInt64(kontoEbilkontoName));
                                    break;
                                }
                            }
                        }
                        // Passes the seven numbers in this fixed order. An empty string stands for
                        // a prefix that matched no row.
                        mfw.SkrParameter(mfw, konto1799, konto1301, kontoGegenkonto, kontoEbilkonto, kontoGewinn, kontoVerlust, kontoEbilkontoName);

                        // The length is marked as detected only if mfw.LaengeSachkonten holds a
                        // value after that call.
                        if (!string.IsNullOrEmpty(mfw.LaengeSachkonten))
                            mfw.Art_Laenge_Sachkonten = "ermittelt";
                    }
                    #endregion

                    #region Debitoren und Kreditoren
                    filesKonto.Clear();
                    allLinesKonto.Clear();

                    var filesDebi = new List<string>();

                    // debiList and kredList collect the number lengths of debtors and creditors
                    // separately, and kreDeList collects both files together, for
                    // Personen_Laengen.
                    var debiList = new List<int>();
                    var kredList = new List<int>();
                    var kreDeList = new List<int>();

                    #region Debitoren
                    filesDebi = Directory.EnumerateFiles(PathZeitraum, personalAccountFile.ToLower(), SearchOption.AllDirectories).ToList();

                    if (filesDebi.Count > 0)
                    {
                        allLinesKonto = File.ReadAllLines(filesDebi[0], Encoding.UTF8).ToList();
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            // Takes column 0 of each data row as the number, whatever the
                            // index.xml map says. A value that parses as double is rewritten by
                            // ToString, which drops leading zeros, so "010001" counts as length 5.
                            // A non-numeric value keeps its written length.
                            var nummerDebi = allLinesKonto[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            if (double.TryParse(nummerDebi, out var d))
                                nummerDebi = d.ToString();

                            debiList.Add(nummerDebi.Length);
                            kreDeList.Add(nummerDebi.Length);
                        }
                    }
                    #endregion

                    #region Kreditoren
                    filesDebi.Clear();
                    allLinesKonto.Clear();

                    // Same measurement for the first kredi.csv found. Its lengths go to kredList
                    // and also join the debtor lengths in kreDeList.
                    filesDebi = Directory.EnumerateFiles(PathZeitraum, naturalPersonAccountFile.ToLower(), SearchOption.AllDirectories).ToList();

                    if (filesDebi.Count > 0)
                    {

                        allLinesKonto = File.ReadAllLines(filesDebi[0], Encoding.UTF8).ToList();
                        for (var i = 1; i < allLinesKonto.Count; i++)
                        {
                            var numberKredit = allLinesKonto[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            if (double.TryParse(numberKredit, out var k))
                                numberKredit = k.ToString();

                            kredList.Add(numberKredit.Length);
                            kreDeList.Add(numberKredit.Length);
                        }

                    }
                    #endregion

                    // If mfw.Result is false after Personen_Laengen, the record is returned at
                    // once with an empty Mandantennummer, and the dtb_mandant2.csv step is
                    // skipped.
                    mfw.Personen_Laengen(mfw, debiList, kredList, kreDeList);
                    if (!mfw.Result)
                    {
                        mfw.Mandantennummer = string.Empty;
                        ListMandant.Add(mfw);

                        return ListMandant;
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(mfw.LaengePersonenkonten))
                            mfw.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    filesDebi.Clear();
                    allLinesKonto.Clear();
                    kreDeList.Clear();
                    #endregion

                    filesKonto.Clear();
                    allLinesKonto.Clear();
                }
                catch (Exception) { }
                #endregion
            }

            #region Mandantendatei des Fremdprogramms übernehmen wenn vorhanden
            // Runs on every path that reaches this point, including a manual check that failed
            // with an answer other than OK. When the export folder holds dtb_mandant2.csv files,
            // MandantenstammGespeichert receives the list of all of them.
            var listMandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (listMandant.Count > 0)
                mfw.MandantenstammGespeichert(mfw, listMandant);
            #endregion

            ListMandant.Add(mfw);

            return ListMandant;
        }

        /// <summary>
        /// Rebuilds the five column maps from index.xml. For each Media/Table, the Name of every
        /// child of VariableLength is stored with that child's zero-based position. The index.xml
        /// is taken from the folder of the first buch.csv found under faktoren.Path_Import.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            #region Felddefinition

            #region 1. Objekte instanzieren
            // New dictionaries on every call, so a second call never mixes in keys from an earlier
            // export. Without any buch.csv they stay empty and no message appears.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            Dict_EBuchungen = new Dictionary<string, int>();
            #endregion

            #region 2. Daten aus der Index.xml verwenden
            var provDatei = "index.xml";
            var lstDatenFile = new List<string>();

            lstDatenFile = Directory.EnumerateFiles(faktoren.Path_Import, "buch.csv".ToLower(), SearchOption.AllDirectories).ToList();

            if (lstDatenFile.Count > 0)
            {
                // DirectoryInfo built on a file path has the containing folder as Parent, so
                // index.xml must lie beside buch.csv.
                var dir = new DirectoryInfo(lstDatenFile.First()).Parent;

                if (File.Exists(Path.Combine(dir.FullName, provDatei)))
                {
                    var xDocument = new XmlDocument();
                    xDocument.XmlResolver = null;
                    try
                    {
                        xDocument.Load(Path.Combine(dir.FullName, provDatei));
                        var xmlNodeValUrl = xDocument.DocumentElement.SelectNodes("//Media//Table");

                        foreach (XmlNode node in xmlNodeValUrl)
                        {
                            // A table is picked by a Contains test on its lowered URL, so the file
                            // name is matched wherever it sits in the path.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debi.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    // zaehler counts the children of VariableLength in order, so
                                    // the stored value is the zero-based column position used to
                                    // index CSV rows. A child without Name is skipped before the
                                    // counter moves. A name seen twice keeps its first position,
                                    // and the counter still advances.
                                    var zaehler = 0;

                                    foreach (XmlNode node2 in xmlNode.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = node2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld
                                                                                                , zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kredi.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var zaehler = 0;
                                    foreach (XmlNode node2 in xmlNode.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = node2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld
                                                                                                , zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("konto.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var zaehler = 0;

                                    foreach (XmlNode node2 in xmlNode.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = node2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld
                                                                                                , zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // "ebuch.csv" contains "buch.csv", so the second test is what keeps
                            // ebuch tables out of Dict_Buchungen. Ebuch tables are handled by the
                            // next block.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buch.csv") &&
                                !(node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ebuch.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var zaehler = 0;

                                    foreach (XmlNode node2 in xmlNode.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = node2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld
                                                                                                , zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ebuch.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var zaehler = 0;

                                    foreach (XmlNode node2 in xmlNode.ChildNodes)
                                    {
                                        var datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = node2.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        // This map is stored on the provider itself, not on
                                        // thirdPartyProvidersImport, because only Buchungen_Ebuch
                                        // reads it.
                                        if (!Dict_EBuchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            Dict_EBuchungen.Add(datenfeld.Feld
                                                                                                , zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception while loading or walking index.xml stops the mapping. The
                        // maps keep the entries added before the failure, and the user gets an
                        // error box.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                                       "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", @"Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", @"DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);

                lstDatenFile.Clear();
            }
            #endregion
            #endregion
        }

        /// <summary>
        /// Entry point of the import. It finds the export CSV files, rebuilds the column maps and
        /// runs the readers. The order matters: ledger accounts, debtors and creditors come first,
        /// then ebuch.csv before buch.csv, because the journal pass groups the ebuch lines.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            #region Einlesen der Stammdaten & Buchungen
            FileInfo fileInfo;

            var pathStammDebitoren = string.Empty;
            var pathStammKreditoren = string.Empty;
            var pathStammSachkonten = string.Empty;
            var pathBuchungenJournal = string.Empty;
            var pathBuchungenEbuch = string.Empty;

            #region Dateien finden 
            // Only exact file names count, compared after lowering. A file is taken only when its
            // import option in faktoren is set. When a name occurs in several folders, the last
            // one enumerated wins.
            foreach (var datei in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(datei);

                var filename = fileInfo.Name.ToLower();

                if (filename.Equals("konto.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                        pathStammSachkonten = fileInfo.FullName;
                }
                else if (filename.Equals("debi.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                        pathStammDebitoren = fileInfo.FullName;
                }
                else if (filename.Equals("kredi.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                        pathStammKreditoren = fileInfo.FullName;
                }
                else if (filename.Equals("buch.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        pathBuchungenJournal = fileInfo.FullName;
                }
                else if (filename.Equals("ebuch.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        pathBuchungenEbuch = fileInfo.FullName;
                }
            }
            #endregion

            #region Importieren 

            // Has to run before the readers, since each reader looks up column positions in the
            // maps built here.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathStammSachkonten))
                Sachkontenstamm(pathStammSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(pathStammDebitoren))
                Debitorenstamm(pathStammDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(pathStammKreditoren))
                Kreditorenstamm(pathStammKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Buchungen_Journal groups the list this call fills, so the two calls must stay in
            // this order.
            if (!string.IsNullOrEmpty(pathBuchungenEbuch))
                Buchungen_Ebuch(pathBuchungenEbuch, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            if (!string.IsNullOrEmpty(pathBuchungenJournal))
                Buchungen_Journal(pathBuchungenJournal, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            #endregion
            #endregion
        }

        /// <summary>
        /// Reads debi.csv into Personenkonto records for ListeStammDebitoren. A row is imported
        /// only if its number converts to a numeric account in the new chart and falls within the
        /// debtor range. Rows that fail go to the hint list or are dropped. All fields are read by
        /// the positions in Dict_Debitoren, with straight quotes removed.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Decodes with the encoding property, which is Encoding.Default unless a caller
            // changes it. Skip(1) below passes over the header row.
            var prepareData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var recordCount = 0;

            foreach (var value in prepareData.Skip(1))
            {
                recordCount++;
                var sortNumber = 0;
                var Personenkonto = new Personenkonto();

                try
                {
                    // Every record gets the fiscal-year start as its date and the new client
                    // number.
                    Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KONTO
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NUMMER", out sortNumber))
                    {
                        Personenkonto.AltKonto = value[sortNumber].Replace("\"", "");

                        // Parsing as double and printing back drops leading zeros, so "0010001"
                        // becomes "10001" before the chart conversion sees it.
                        if (Double.TryParse(Personenkonto.AltKonto, out var d))
                            Personenkonto.AltKonto = d.ToString();

                        Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric result is rejected. It goes to the hint list only when no
                        // chart change is active, and in both cases the row is not imported.
                        if (!Double.TryParse(Personenkonto.KONTO, out var d2))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                            }
                            continue;
                        }

                        // Multiplier example: account 10001 with Multiplikator_Personenkonten 10
                        // becomes 100010. A multiplier of 1 or less leaves the number unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            var lng = Convert.ToInt64(Personenkonto.KONTO);
                            Personenkonto.KONTO = Convert.ToString(lng * faktoren.Multiplikator_Personenkonten);
                        }

                        #region Skr Pruefung
                        // Range check on the final number. Outside Neu_Skr_Von_Debitoren through
                        // Neu_Skr_Bis_Debitoren, Error_Multiplizieren asks the user. OK moves the
                        // record to the hint list and continues. Any other answer ends the whole
                        // debtor import at once, leaving the rows already added in file order
                        // because the final sort is skipped.
                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (Personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                                continue;
                            }

                            return;
                        }
                        #endregion
                    }
                    else
                        continue;

                    // KURZBEZEICHNUNG
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BEZEICHNUNG", out sortNumber))
                    {
                        Personenkonto.KURZBEZ = value[sortNumber].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG = value[sortNumber].Replace("\"", "");
                    }

                    // 1. Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BEZEICHNUNG2", out sortNumber))
                        Personenkonto.BEZEICHNUNG2 = value[sortNumber].Replace("\"", "");

                    // Strasse
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out sortNumber))
                        Personenkonto.STRASSE = value[sortNumber].Replace("\"", "");

                    // PFach
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("POSTFACH", out sortNumber))
                        Personenkonto.POSTFACH = value[sortNumber].Replace("\"", "");

                    // Ort
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out sortNumber))
                        Personenkonto.ORT = value[sortNumber].Replace("\"", "");

                    // PLZ
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out sortNumber))
                        Personenkonto.PLZ = value[sortNumber].Replace("\"", "");

                    // LandZeichen
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LANDZEICHEN", out sortNumber))
                    {
                        // Replace acts on every "DE" in the value, so "DE" becomes "D".
                        // LandIsoCode takes the unchanged value only when it has at least two
                        // characters, so "A" sets LAND but no ISO code.
                        Personenkonto.LAND = value[sortNumber].Replace("\"", "").Replace("DE", "D");

                        if (value[sortNumber].Replace("\"", "").Length >= 2)
                            Personenkonto.LandIsoCode = value[sortNumber].Replace("\"", "");
                    }

                    // Steuernummer
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STEUERNR", out sortNumber))
                        Personenkonto.STEUERNUMMER = value[sortNumber].Replace("\"", "");

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Personenkonto);
                }
                catch (Exception ex)
                {
                    // A failing row is reported with its data-row number, counted from 1 after the
                    // header. OK skips the row and goes on. Any other answer ends the import
                    // without the final sort.
                    if (Personenkonto.ErrorResult(ex, recordCount).ToString() == "OK")
                        continue;

                    return;
                }
            }

            prepareData.Clear();

            // Sorts by the numeric account, so 9000 comes before 10000, which a string sort would
            // reverse.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Same steps as Debitorenstamm for kredi.csv, using Dict_Kreditoren, the creditor number
        /// range and ListeStammKreditoren. The two readers run parallel step for step.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var prepareData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var recordCount = 0;

            foreach (var value in prepareData.Skip(1))
            {
                recordCount++;
                var sortNumber = 0;
                var Personenkonto = new Personenkonto();

                try
                {
                    Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KONTO
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NUMMER", out sortNumber))
                    {
                        Personenkonto.AltKonto = value[sortNumber].Replace("\"", "");

                        if (Double.TryParse(Personenkonto.AltKonto, out var d))
                            Personenkonto.AltKonto = d.ToString();

                        Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!Double.TryParse(Personenkonto.KONTO, out var d2))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                            }
                            continue;
                        }

                        // Same multiplier rule as for debtors: 70001 with a multiplier of 10
                        // becomes 700010.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            var lng = Convert.ToInt64(Personenkonto.KONTO);
                            Personenkonto.KONTO = Convert.ToString(lng * faktoren.Multiplikator_Personenkonten);
                        }

                        #region Skr Pruefung
                        // The creditor range check. An answer other than OK ends the creditor
                        // import here, without sorting.
                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (Personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                                continue;
                            }

                            return;
                        }
                        #endregion
                    }
                    else
                        continue;

                    // KURZBEZEICHNUNG
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BEZEICHNUNG", out sortNumber))
                    {
                        Personenkonto.KURZBEZ = value[sortNumber].Replace("\"", "");
                        Personenkonto.BEZEICHNUNG = value[sortNumber].Replace("\"", "");
                    }

                    // 1. Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BEZEICHNUNG2", out sortNumber))
                        Personenkonto.BEZEICHNUNG2 = value[sortNumber].Replace("\"", "");

                    // Strasse
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out sortNumber))
                        Personenkonto.STRASSE = value[sortNumber].Replace("\"", "");

                    // PFach
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("POSTFACH", out sortNumber))
                        Personenkonto.POSTFACH = value[sortNumber].Replace("\"", "");

                    // Ort
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out sortNumber))
                        Personenkonto.ORT = value[sortNumber].Replace("\"", "");

                    // PLZ
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out sortNumber))
                        Personenkonto.PLZ = value[sortNumber].Replace("\"", "");

                    // LandZeichen
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LANDZEICHEN", out sortNumber))
                    {
                        Personenkonto.LAND = value[sortNumber].Replace("\"", "").Replace("DE", "D");

                        if (value[sortNumber].Replace("\"", "").Length >= 2)
                            Personenkonto.LandIsoCode = value[sortNumber].Replace("\"", "");
                    }

                    // Steuernummer
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STEUERNR", out sortNumber))
                        Personenkonto.STEUERNUMMER = value[sortNumber].Replace("\"", "");

                    // Only rows that passed the number checks reach this list. Rejected and
                    // out-of-range rows sit in the shared hint list instead.
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Personenkonto);
                }
                catch (Exception ex)
                {
                    if (Personenkonto.ErrorResult(ex, recordCount).ToString() == "OK")
                        continue;

                    return;
                }
            }

            prepareData.Clear();

            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads konto.csv into Sachkonto records and, for numbers with a dot, into sub-accounts.
        /// Unlike the personal accounts there is no lower bound and no prompt: a number above
        /// Neu_Skr_Bis_Sachkonten is dropped silently.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var prepareData = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            var recordCount = 0;

            foreach (var value in prepareData.Skip(1))
            {
                recordCount++;

                var Sachkonto = new Sachkonto();
                // A new Unterkonto per row. It is kept only when its SATZARTUKTO is "UK" at the
                // end of the row.
                var unterkonto = new Unterkonto();
                var sortNumber = 0;

                try
                {
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KONTO
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NUMMER", out sortNumber))
                    {
                        Sachkonto.AltKonto = value[sortNumber].Replace("\"", "");

                        if (Double.TryParse(Sachkonto.AltKonto, out var d))
                            Sachkonto.AltKonto = d.ToString();

                        Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // Same rejection rule as for personal accounts: the hint list only without
                        // an active chart change, and the row is skipped either way.
                        if (!Double.TryParse(Sachkonto.KONTO, out var d2))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto);
                            }
                            continue;
                        }
                    }

                    // BEZEICHNUNG
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZEICHNUNG", out sortNumber))
                    {
                        Sachkonto.KURZBEZ = value[sortNumber].Replace("\"", "");
                        Sachkonto.BEZEICHNUNG = value[sortNumber].Replace("\"", "");

                        // A converted number such as "4400.1" is split at the dot. "4400" stays as
                        // the account, and "1" becomes the sub-account number together with the
                        // row's label. The Sachkonto's own labels are then blanked. This happens
                        // only when the BEZEICHNUNG column is mapped.
                        var s_nummer = Sachkonto.KONTO.Split('.');
                        if (s_nummer.Length > 1)
                        {
                            Sachkonto.KONTO = s_nummer[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,
                                                                    s_nummer[1], Sachkonto.BEZEICHNUNG, s_nummer[0]);
                            Sachkonto.KURZBEZ = "";
                            Sachkonto.BEZEICHNUNG = "";
                        }
                    }

                    // Sachkonto_Nummern_Erweitern runs only for numeric numbers. A non-numeric one
                    // throws in Convert.ToInt64 below and goes to ErrorResult.
                    if (Double.TryParse(Sachkonto.KONTO, out _))
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);

                    // The test runs after Sachkonto_Nummern_Erweitern, so the upper limit applies
                    // to the final number. A dropped account also drops its sub-account, since
                    // both are added after this test.
                    if (Convert.ToInt64(Sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                        continue;

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);

                    if (unterkonto.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                }
                catch (Exception ex)
                {
                    if (Sachkonto.ErrorResult(ex, recordCount).ToString() == "OK")
                        continue;

                    return;
                }
            }

            prepareData.Clear();

            // Both lists are sorted numerically, the sub-accounts by their own KONTO value.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }

        /// <summary>
        /// Reads ebuch.csv, the single lines of bookings, into listEbuchungen. Accounts are
        /// converted as in the journal, but only the number, date, amounts and tax key are taken.
        /// The lines are not added to ListeBuchung here. Buchungen_Journal uses them to expand
        /// bookings that have three or more lines.
        /// </summary>
        private void Buchungen_Ebuch(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Replaced on every call, so lines from an earlier import do not reach the grouping.
            listEbuchungen = new List<Buchung>();

            #region Datensaetze
            var prepareData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var recordCount = 0;

            foreach (var value in prepareData.Skip(1))
            {
                recordCount++;
                var sortNumber = 0;

                var Buchung = new Buchung();
                var unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KONTO
                    if (Dict_EBuchungen.TryGetValue("KONTO", out sortNumber))
                    {
                        Buchung.AltKonto = value[sortNumber].Replace("\"", "");

                        if (Double.TryParse(Buchung.AltKonto, out double d))
                            Buchung.AltKonto = d.ToString();

                        // A numeric number goes to the skip test in its Int64 form, any other in
                        // its written form. A skipped account drops the whole line.
                        bool skipKonto = false;
                        if (Double.TryParse(Buchung.AltKonto, out double d1))
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        else
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);

                        if (skipKonto)
                            continue;

                        // A rejected account still sends the record to the hint list. It is not
                        // added to listEbuchungen, because everything after this point sits in the
                        // else branch.
                        Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (Buchung.Abgelehnt)
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        else
                        {
                            // GEGENKONTO
                            if (Dict_EBuchungen.TryGetValue("GEGENKONTO", out sortNumber))
                            {
                                Buchung.AltGegenkonto = value[sortNumber].Replace("\"", "");
                                // "-1" as counter account is replaced by the clearing account
                                // Neu_Skr_VerrechnungsKonto before conversion.
                                if (Buchung.AltGegenkonto == "-1")
                                    Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                if (Double.TryParse(Buchung.AltGegenkonto, out var d2))
                                    Buchung.AltGegenkonto = d2.ToString();

                                Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                // A rejected counter account sends the line to the hint list and
                                // skips it.
                                if (Buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                    continue;
                                }
                            }

                            // BUCHUNGSSATZNUMMER
                            if (Dict_EBuchungen.TryGetValue("NUMMER", out sortNumber))
                                Buchung.SortNumber = value[sortNumber].Replace("\"", "");

                            // DATUM
                            if (Dict_EBuchungen.TryGetValue("DATUM", out sortNumber))
                            {
                                Buchung.BUCHUNGSDATUMTAG = value[sortNumber].Replace("\"", "");
                                // The same text serves as booking and receipt date. DateTime.Parse
                                // uses the current culture, so a date it cannot read throws into
                                // ErrorResult.
                                Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);
                                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                Buchung.BELEGDATUM = value[sortNumber].Replace("\"", "");
                                Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                            }

                            //V_SOLL
                            if (Dict_EBuchungen.TryGetValue("SOLL", out sortNumber))
                            {
                                if (!string.IsNullOrEmpty(value[sortNumber].Replace("\"", "")))
                                    Buchung.BetragSoll = Convert.ToDouble(value[sortNumber].Replace("\"", ""));
                                else
                                    Buchung.BetragSoll = 0;
                            }
                            //V_HABEN
                            if (Dict_EBuchungen.TryGetValue("HABEN", out sortNumber))
                            {
                                if (!string.IsNullOrEmpty(value[sortNumber].Replace("\"", "")))
                                    Buchung.BetragHaben = Convert.ToDouble(value[sortNumber].Replace("\"", ""));
                                else
                                    Buchung.BetragHaben = 0;
                            }
                            //V_BETRAG
                            Buchung.BETRAG = Buchung.BetragSoll - Buchung.BetragHaben;

                            // Lines that net to zero are dropped, so they never count toward a
                            // group's size in Buchungen_Journal.
                            if (Buchung.BETRAG == 0)
                                continue;
                            // V_BST
                            if (Dict_EBuchungen.TryGetValue("TAXKEY", out sortNumber))
                            {
                                Buchung.BUCHSTEUERSL = value[sortNumber].Replace("\"", "");
                                if (Buchung.BUCHSTEUERSL == "0")
                                    Buchung.BUCHSTEUERSL = string.Empty;
                            }

                            #region Objektliste sortieren, hinzufuegen
                            listEbuchungen.Add(Buchung);
                            #endregion
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors are handled per line as in the other readers. An answer other than OK
                    // leaves listEbuchungen with the lines read so far.
                    if (Buchung.ErrorResult(ex, recordCount).ToString() == "OK")
                        continue;

                    return;
                }
            }

            prepareData.Clear();
            #endregion
        }

        /// <summary>
        /// Reads buch.csv into ListeBuchung. Each row is converted like an ebuch line and also gets
        /// receipt numbers, text and carry-forward marking. It is then kept, replaced by its ebuch
        /// lines or dropped, depending on how many ebuch lines share its booking number.
        /// </summary>
        private void Buchungen_Journal(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            #region Datensaetze
            var prepareData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            var recordCount = 0;

            // Groups the ebuch lines once by SortNumber. The lookup further down searches these
            // groups linearly for each journal row.
            var grp = (listEbuchungen ?? new List<Buchung>()).GroupBy(b => b.SortNumber).ToList();

            foreach (var value in prepareData.Skip(1))
            {
                recordCount++;
                var sortNumber = 0;

                var Buchung = new Buchung();
                var unterkonto = new Unterkonto();

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // KONTO
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out sortNumber))
                    {
                        Buchung.AltKonto = value[sortNumber].Replace("\"", "");

                        if (Double.TryParse(Buchung.AltKonto, out double d))
                            Buchung.AltKonto = d.ToString();

                        bool skipKonto = false;
                        if (Double.TryParse(Buchung.AltKonto, out double d1))
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        else
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);

                        if (skipKonto)
                            continue;

                        Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // As in Buchungen_Ebuch, a rejected account goes to the hint list and the
                        // rest of the row is not read.
                        if (Buchung.Abgelehnt)
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                        else
                        {
                            // GEGENKONTO
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGENKONTO", out sortNumber))
                            {
                                // Same replacement of "-1" by the clearing account as for ebuch
                                // lines.
                                Buchung.AltGegenkonto = value[sortNumber].Replace("\"", "");
                                if (Buchung.AltGegenkonto == "-1")
                                    Buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                                if (Double.TryParse(Buchung.AltGegenkonto, out var d2))
                                    Buchung.AltGegenkonto = d2.ToString();

                                Buchung.GEGENKONTO = Buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                if (Buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                                    continue;
                                }
                            }

                            // BUCHUNGSSATZNUMMER
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NUMMER", out sortNumber))
                                Buchung.Buchungssatznummer = value[sortNumber].Replace("\"", "");

                            // DATUM
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DATUM", out sortNumber))
                            {
                                Buchung.BUCHUNGSDATUMTAG = value[sortNumber].Replace("\"", "");
                                // The booking date also gives the fiscal-year month and the
                                // calendar month and year. A date the current culture cannot parse
                                // throws into ErrorResult.
                                Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);
                                Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                Buchung.BELEGDATUM = value[sortNumber].Replace("\"", "");
                                Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);
                            }

                            // BELEG1 and BELEG2 come only from the journal. Split bookings copy
                            // them from this row.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG1", out sortNumber))
                                Buchung.BELEGNR = value[sortNumber].Replace("\"", "");

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG2", out sortNumber))
                                Buchung.BELEGNR2 = value[sortNumber].Replace("\"", "");

                            //V_SOLL
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL", out sortNumber))
                            {
                                // Same amount rule as for ebuch lines: empty means 0, and the net
                                // is debit minus credit.
                                if (!string.IsNullOrEmpty(value[sortNumber].Replace("\"", "")))
                                    Buchung.BetragSoll = Convert.ToDouble(value[sortNumber].Replace("\"", ""));
                                else
                                    Buchung.BetragSoll = 0;
                            }
                            //V_HABEN
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HABEN", out sortNumber))
                            {
                                if (!string.IsNullOrEmpty(value[sortNumber].Replace("\"", "")))
                                    Buchung.BetragHaben = Convert.ToDouble(value[sortNumber].Replace("\"", ""));
                                else
                                    Buchung.BetragHaben = 0;
                            }
                            //V_BETRAG
                            Buchung.BETRAG = Buchung.BetragSoll - Buchung.BetragHaben;

                            // A journal row that nets to zero is dropped before the group lookup,
                            // so its ebuch lines are never used.
                            if (Buchung.BETRAG == 0)
                                continue;

                            // V_TEXT
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out sortNumber))
                                Buchung.BUCHUNGSTEXT = value[sortNumber].Replace("\"", "").Replace(";", "-");

                            // V_BST
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("TAXKEY", out sortNumber))
                            {
                                Buchung.BUCHSTEUERSL = value[sortNumber].Replace("\"", "");
                                if (Buchung.BUCHSTEUERSL == "0")
                                    Buchung.BUCHSTEUERSL = string.Empty;
                            }

                            #region Ableitende Felder
                            // SortNumber takes the booking number, or stays empty when NUMMER is
                            // not mapped, for the match against the ebuch groups.
                            Buchung.SortNumber = $"{Buchung.Buchungssatznummer}";

                            // Both calls take the original numbers as Int64, so a non-numeric
                            // original account or counter account throws here and goes to
                            // ErrorResult.
                            Buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchung.AltKonto), faktoren);
                            Buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchung.AltGegenkonto), faktoren);

                            #region Saldovortrag
                            // Saldovortrag Sachkonto
                            if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                            {
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                            }

                            // Saldovortrag Debitor
                            else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                            {
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                            }

                            // Saldovortrag Kreditor
                            else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                            {
                                Buchung.BUCHUNGSSL = "7";
                                Buchung.BetragSaldovortrag = Buchung.BETRAG;
                            }
                            #endregion

                            // zuordnung zu einzelbuchung
                            var list = grp.FirstOrDefault(y => y.Key == Buchung.SortNumber);
                            if (list != null)
                            {
                                if (list.Count() < 3)
                                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                                else
                                {
                                    foreach (var einzelBuch in list)
                                    {
                                        // Each split booking takes account, original counter
                                        // account and amount from its ebuch line, the counter
                                        // account from Neu_Skr_VerrechnungsKonto, and date,
                                        // receipt data and text from the journal row. It carries
                                        // no tax key, BUCHUNGSSL or carry-forward amount. Each
                                        // journal row with this number adds the full set again.
                                        var etriebBuchung = new Buchung();
                                        etriebBuchung.MANDANT = Buchung.MANDANT;
                                        etriebBuchung.AltKonto = einzelBuch.AltKonto;
                                        etriebBuchung.KONTO = einzelBuch.KONTO;
                                        etriebBuchung.AltGegenkonto = einzelBuch.AltGegenkonto;
                                        etriebBuchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        etriebBuchung.BUCHUNGSDATUMTAG = Buchung.BUCHUNGSDATUMTAG;
                                        etriebBuchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, etriebBuchung.BUCHUNGSDATUMTAG);
                                        etriebBuchung.KaldenderJahrMonat = DateTime.Parse(etriebBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                        etriebBuchung.KaldenderJahrJahr = DateTime.Parse(etriebBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                        etriebBuchung.BELEGDATUM = Buchung.BELEGDATUM;
                                        etriebBuchung.BELEGNR = Buchung.BELEGNR;
                                        etriebBuchung.BELEGNR2 = Buchung.BELEGNR2;
                                        etriebBuchung.BETRAG = einzelBuch.BETRAG;
                                        etriebBuchung.BUCHUNGSTEXT = Buchung.BUCHUNGSTEXT;

                                        thirdPartyProvidersImport.ListeBuchung.Add(etriebBuchung);
                                    }
                                }
                            }
                            #endregion
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (Buchung.ErrorResult(ex, recordCount).ToString() == "OK")
                        continue;

                    return;
                }
            }

            prepareData.Clear();
            // Empties the shared ebuch list once the journal is done, so a later journal pass sees
            // only lines from a new Buchungen_Ebuch call.
            listEbuchungen?.Clear();
            #endregion
        }

        /// <summary>
        /// Decoding used by all four CSV readers through PrepareData. On .NET Framework,
        /// Encoding.Default is the system's ANSI code page, whereas
        /// MandantenstammAusWirtschaftsjahr reads the same files as UTF-8.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.Default;
    }
}
