/*
 * Detects and reads a tax-audit export made of semicolon-separated CSV tables plus an index.xml
 * that names each table's columns. It converts the export into client master data, general ledger
 * accounts, sub-accounts, customer and supplier accounts with addresses, and postings for the
 * import object. CanConvert and MandantenstammAusWirtschaftsjahr run first to recognise the export
 * and read the client's fiscal-year data. DatenEinlesen then finds the table files and calls
 * DatenfelderErmitteln to build column-position dictionaries from index.xml. After that it runs
 * the readers in a fixed order, addresses first, because the customer and supplier readers copy
 * address fields out of DictAdressen. Every reader runs source account numbers through the old
 * chart's converters and appends results to the lists on ThirdPartyProvidersImport.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;

/// <summary>
/// Provider object whose state lives between calls: the address column map and address table filled
/// by the address reader are read later by the customer and supplier readers, and encoding is used
/// for every file read.
/// </summary>
public class Datac : IThirdPartyProvider
{
    /// <summary>
    /// Maps each address column name from index.xml to its zero-based field position in
    /// adressen.csv; it is rebuilt on every DatenfelderErmitteln call.
    /// </summary>
    public Dictionary<string, int> DictAdressenIndexXml { get; set; }
    /// <summary>
    /// Address records keyed by the normalised source account number (AltKonto), filled by Adressen
    /// and looked up by Debitoren and Kreditoren.
    /// </summary>
    public Dictionary<string, Personenkonto> DictAdressen { get; set; }
    /// <summary>
    /// The properties from here down report fixed capabilities and default checkbox states, so this
    /// provider always offers postings, customers, suppliers, general ledger and sub-ledger
    /// accounts, and never asset accounting, open-item or balance lists, prefixes or documents.
    /// </summary>
    public string Aufbereitungsart => "BSL 4";
    public bool Automatically { get; set; }
    public bool cbx_Aufbereitung_Enabled { get; set; } = false;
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
    public bool skipKonten_Standard => false;
    public bool Praefix_Freischalten => false;
    public bool Praefix_Chk_Ersetzen_Checked => false;
    public bool Praefix_Chk_Voranstellen_Checked => false;
    public bool Praefix_Chk_Ersetzen_Enabled => false;
    public bool Praefix_Chk_Voranstellen_Enabled => false;
    public int Praefix_Txt_Debitoren_Value => 0;
    public int Praefix_Txt_Kreditoren_Value => 0;
    /// <summary>
    /// No ToString override appears in this class, so this is the full type name; callers take the
    /// part after the last dot to get the bare provider name.
    /// </summary>
    public string NameDerKlasse => this.ToString();

    /// <summary>
    /// Returns true only when the given paths include all four of bookings, general ledger
    /// accounts, client info and index.xml, matched by exact file name without regard to case and
    /// regardless of folder. Address, customer and supplier tables are not required, so an export
    /// without them is still accepted.
    /// </summary>
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
        string name_Konten_Sachkonten = "sachkto.csv";
        string name_text_Buchungen = "buchungen.csv";
        string name_Mandant = "mandantinfo.csv";
        string name_XML = "index.xml";

        bool check_Konten_Sachkonten = false;
        bool check_Konten_Buchungen = false;
        bool check_Mandant = false;

        bool check_XML = false;

        foreach (string s in FremdanbieterInfos)
        {
            FileInfo fileInfo = new FileInfo(s);

            if (fileInfo.Name.ToLower().Equals(name_text_Buchungen))
            {
                check_Konten_Buchungen = true;
            }

            if (fileInfo.Name.ToLower().Equals(name_Konten_Sachkonten))
            {
                check_Konten_Sachkonten = true;
            }

            if (fileInfo.Name.ToLower().Equals(name_Mandant))
            {
                check_Mandant = true;
            }

            if (fileInfo.Name.ToLower().Equals(name_XML))
            {
                check_XML = true;
            }

        }

        // Duplicates do no harm because each flag is only ever set to true; an empty sequence
        // gives false.
        return check_Konten_Buchungen && check_Konten_Sachkonten && check_Mandant && check_XML;

    }

    public List<string> EmbeddedProvider()
    {
        // SetControls matches provider names against this list, so the string here must equal the
        // provider name the caller passes.
        return new List<string> { "Datac" };
    }

    /// <summary>
    /// Returns true when ProviderName is exactly one of the names from EmbeddedProvider; the
    /// comparison is case-sensitive.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
        bool var = false;

        EmbeddedProvider().ToString();
        foreach (var item in EmbeddedProvider())
        {
            if (item == ProviderName)
            {
                var = true;
                break;
            }
        }
        return var;
    }

    /// <summary>
    /// Builds one Mandantenstamm per line of every mandantinfo.csv under PathZeitraum. When the
    /// manual check fails the result is either a single entry with an empty client number or an
    /// empty list, depending on the analysis error answer. More than one index.xml in the tree
    /// yields a single failed entry, because only one fiscal year can be read at a time. Read
    /// errors are shown in message boxes, and the lines read so far are still returned.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
        Analyse analyse = new Analyse();
        List<Mandantenstamm> list = new List<Mandantenstamm>();
        FileInfo fileInfo;
        string fullName;
        List<string> fileLines = new List<string>();
        StringReader sr;

        Mandantenstamm mandantenstamm = new Mandantenstamm();

        // In manual mode the analysis fills mandantenstamm.Result; every other mode skips the
        // check and proceeds as successful.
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
            // If the error answer is anything other than "OK", no entry is added and the method
            // falls through to return an empty list.
            if (analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                mandantenstamm.Mandantennummer = string.Empty;
                list.Add(mandantenstamm);
                return list;
            }
        }
        else
        {
            // Zero matches is allowed and the method goes on; only more than one index.xml stops
            // it.
            List<string> indexDateien = Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories).ToList();

            if (indexDateien.Count > 1)
            {
                mandantenstamm.Error_AnzahlJahre_Result(indexDateien.Count, NameDerKlasse.Split('.').Last()).ToString();
                indexDateien.Clear();
                mandantenstamm.Mandantennummer = string.Empty;
                mandantenstamm.Result = false;
                list.Add(mandantenstamm);
                return list;
            }

            try
            {
                // Every mandantinfo.csv anywhere below the period folder is read, and each of its
                // lines becomes its own client entry.
                foreach (var file in Directory.EnumerateFiles(PathZeitraum, "mandantinfo.csv", System.IO.SearchOption.AllDirectories))
                {
                    fileInfo = new FileInfo(file);

                    string filename = fileInfo.Name.ToLower();

                    fullName = fileInfo.FullName;

                    try
                    {
                        // Lines are parsed one at a time rather than with a single parser over the
                        // file, so that a malformed line can be retried without quote handling
                        // while the others keep normal quote handling.
                        fileLines = File.ReadAllLines(fullName, encoding).ToList();
                        for (int i = 0; i <= fileLines.Count - 1; i++)
                        {
                            string[] data;

                            // First attempt treats quoted fields as enclosed, so semicolons inside
                            // quotes stay part of the field; if TextFieldParser throws on
                            // unbalanced quotes, the catch parses the same line again with quotes
                            // as plain characters.
                            try
                            {
                                sr = new StringReader(fileLines[i]);
                                using (TextFieldParser tfp = new TextFieldParser(sr))
                                {
                                    tfp.Delimiters = new[] { ";" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = true;
                                    data = tfp.ReadFields();
                                }
                                sr.Dispose();
                                sr = null;
                            }
                            catch (Exception)
                            {
                                // Fallback parse: quotes are taken literally, and the Replace
                                // calls below strip them from each field.
                                sr = new StringReader(fileLines[i]);
                                using (TextFieldParser tfp = new TextFieldParser(sr))
                                {
                                    tfp.Delimiters = new[] { ";" };
                                    tfp.TextFieldType = FieldType.Delimited;
                                    tfp.HasFieldsEnclosedInQuotes = false;
                                    data = tfp.ReadFields();
                                }
                                sr.Dispose();
                                sr = null;
                            }

                            // A fresh instance per line, so the object used by the manual check
                            // above is not reused for the data.
                            mandantenstamm = new Mandantenstamm();

                            // Fixed field positions are used here, not index.xml: 0 number, 1
                            // name, 2 short name, 4 street, 5 postcode, 6 city, 9 phone, 10 fax,
                            // 12 chart, 13 and 14 fiscal-year start and end, 16 and 17 account
                            // lengths. A line with fewer than 18 fields throws, and the outer
                            // catch ends reading that file.
                            mandantenstamm.Mandantennummer = data[0].Replace("\"", "");
                            mandantenstamm.Name1 = data[1].Replace("\"", "");
                            mandantenstamm.Kurzbezeichnung = data[2].Replace("\"", "");
                            mandantenstamm.Strasse = data[4].Replace("\"", "");
                            mandantenstamm.Plz = data[5].Replace("\"", "");
                            mandantenstamm.Ort = data[6].Replace("\"", "");
                            mandantenstamm.Telefon1 = data[9].Replace("\"", "");
                            mandantenstamm.Fax = data[10].Replace("\"", "");
                            // Strips the letters before parsing, so for example "SKR04" becomes
                            // "04", parses to 4 and is stored as "4"; anything that does not parse
                            // leaves both chart fields empty.
                            if (int.TryParse(data[12].Replace("\"", "").Replace("SKR", ""), out int result))
                            {
                                mandantenstamm.SKR = result.ToString();
                                mandantenstamm.SkrArt = "angeliefert";
                            }
                            else
                            {
                                mandantenstamm.SKR = string.Empty;
                                mandantenstamm.SkrArt = string.Empty;
                            }
                            // Account lengths are copied as text without checks, and all four
                            // length kinds are marked as delivered.
                            mandantenstamm.LaengeSachkonten = data[16].Replace("\"", "");
                            mandantenstamm.LaengePersonenkonten = data[17].Replace("\"", "");
                            mandantenstamm.Art_Laenge_Sachkonten = "angeliefert";
                            mandantenstamm.Art_Laenge_Personenkonten = "angeliefert";
                            mandantenstamm.Art_Laenge_Debitoren = "angeliefert";
                            mandantenstamm.Art_Laenge_Kreditoren = "angeliefert";

                            // Both dates are expected as eight digits in DDMMYYYY order without
                            // separators; a shorter value makes Substring throw, and the catch
                            // empties every date part.
                            try
                            {
                                string datum_bis = data[13].Replace("\"", "");
                                mandantenstamm.WjBeginnTag = datum_bis.Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = datum_bis.Substring(2, 2);
                                mandantenstamm.WjBeginnJahr = datum_bis.Substring(4, 4);
                                // The begin date is always built with day 01 and the parsed month
                                // and year, so a start day in the data only survives in
                                // WjBeginnTag.
                                mandantenstamm.WjBeginn = "01." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                string datum_bis2 = data[14].Replace("\"", "");
                                mandantenstamm.WjEndeTag = datum_bis2.Substring(0, 2);
                                mandantenstamm.WjEndeMonat = datum_bis2.Substring(2, 2);
                                mandantenstamm.WjEndeJahr = datum_bis2.Substring(4, 4);
                                // The end date keeps its own day, giving DD.MM.YYYY.
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                                // Jahr is taken from the start year and is not set when date
                                // parsing fails.
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                            }
                            catch (Exception)
                            {
                                // Clears every date part so that no half-parsed date is left; Jahr
                                // keeps whatever value it had.
                                mandantenstamm.WjBeginnTag = string.Empty;
                                mandantenstamm.WjBeginnMonat = string.Empty;
                                mandantenstamm.WjBeginnJahr = string.Empty;
                                mandantenstamm.WjBeginn = string.Empty;
                                mandantenstamm.WjEndeTag = string.Empty;
                                mandantenstamm.WjEndeMonat = string.Empty;
                                mandantenstamm.WjEndeJahr = string.Empty;
                                mandantenstamm.WjEnde = string.Empty;
                            }

                            // The folder holding mandantinfo.csv is recorded as the source folder
                            // for this client.
                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;

                            list.Add(mandantenstamm);

                        }

                    }
                    catch (Exception ex)
                    {
                        // The error message is shown, that file is abandoned and the loop goes on
                        // with the next mandantinfo.csv; entries already added stay in the list.
                        MessageBox.Show(ex.Message, "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

            // An optional dtb_mandant2.csv anywhere in the tree triggers saving of client data.
            List<string> mandantDateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (mandantDateien.Count > 0)
            {
                // This runs on the last Mandantenstamm created in the loop (or the initial one if
                // none was read), passing the found file paths.
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandantDateien);
            }


        }

        return list;
    }

    /// <summary>
    /// Entry point for the actual conversion. It collects the table paths under
    /// faktoren.Path_Import, builds the column maps, and then runs the readers in dependency order,
    /// addresses before customers and suppliers because those readers copy from DictAdressen.
    /// </summary>
    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
        string path_sachkonten = string.Empty;
        string path_adressen = string.Empty;
        string path_debitoren = string.Empty;
        string path_kreditoren = string.Empty;
        string path_buchungen = string.Empty;

        // File names are matched with Contains, so any name ending in one of these table names
        // matches; if several files match, the last one enumerated wins.
        foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
        {
            var fileinfo = new FileInfo(file);

            string filename = fileinfo.Name.ToLower();
            // A table the user has not ticked keeps an empty path, which later skips its reader.
            if (filename.Contains("sachkto.csv"))
            {
                if (faktoren.Chk_Sachkonten)
                {
                    path_sachkonten = fileinfo.FullName;
                }
                else
                {
                    continue;
                }
            }
            else
                if (filename.Contains("adressen.csv"))
            {
                // Addresses are always picked up, whatever the checkboxes say, because customer
                // and supplier accounts take their address fields from them.
                path_adressen = fileinfo.FullName;
            }
            else
                if (filename.Contains("debitor.csv"))
            {
                if (faktoren.Chk_Debitoren)
                {
                    path_debitoren = fileinfo.FullName;
                }
                else
                {
                    continue;
                }
            }
            else
                if (filename.Contains("kreditor.csv"))
            {
                if (faktoren.Chk_Kreditoren)
                {
                    path_kreditoren = fileinfo.FullName;
                }
                else
                {
                    continue;
                }
            }
            else
                if (filename.Contains("buchungen.csv"))
            {
                if (faktoren.Chk_Buchungen)
                {
                    path_buchungen = fileinfo.FullName;
                }
                else
                {
                    continue;
                }
            }

        }


        // Must run before any reader: it recreates the column dictionaries, and a reader whose
        // dictionary has no KONTO entry skips every row.
        DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

        // Order matters here: Adressen fills DictAdressen before Debitoren and Kreditoren read it.
        if (!string.IsNullOrEmpty(path_adressen))
        {
            Adressen(path_adressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(path_debitoren))
        {
            Debitoren(path_debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(path_kreditoren))
        {
            Kreditoren(path_kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(path_sachkonten))
        {
            Sachkonten(path_sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        // Postings are read last, after all account lists have been built.
        if (!string.IsNullOrEmpty(path_buchungen))
        {
            Buchungen_BSL4(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

    }
    /// <summary>
    /// Reads index.xml and, for each table it describes, maps each column Name to its position.
    /// These maps tell the readers which CSV field holds which value. All dictionaries are
    /// recreated first, so when no buchungen.csv or index.xml exists they stay empty and the
    /// readers then skip every row.
    /// </summary>
    private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
    {
        thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

        DictAdressenIndexXml = new Dictionary<string, int>();

        string SearchPattern = "index.xml";

        // Only the first bookings file found is used to locate index.xml.
        List<string> buchungsDateien = Directory.EnumerateFiles(faktoren.Path_Import, "buchungen.csv", System.IO.SearchOption.AllDirectories).ToList();
        if (buchungsDateien.Count > 0)
        {
            // A DirectoryInfo built from the file path has the file's folder as Parent, so
            // index.xml must sit next to buchungen.csv.
            var directoryInfo = new DirectoryInfo(buchungsDateien.First());
            directoryInfo = directoryInfo.Parent;

            if (File.Exists(Path.Combine(directoryInfo.FullName, SearchPattern)))
            {
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver, external DTDs or entities referenced by index.xml are not
                // fetched while it loads.
                xmlDoc.XmlResolver = null;
                try
                {
                    xmlDoc.Load(Path.Combine(directoryInfo.FullName, SearchPattern));

                    // Each Table element below Media describes one CSV file; its URL child names
                    // the file and its VariableLength children list the columns in file order.
                    foreach (XmlNode element in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
                    {

                        // Matched by substring of the URL, the same rule DatenEinlesen uses for
                        // file names.
                        if ((element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkto.csv"))
                        {
                            XmlNode mainNode = element.SelectSingleNode("VariableLength");

                            try
                            {
                                // i is the column position; it only goes up for columns whose Name
                                // could be read, so a column without a Name shifts every later
                                // column down by one.
                                int i = 0;
                                foreach (XmlNode node in mainNode.ChildNodes)
                                {
                                    Datenfeld dataElement = new Datenfeld();

                                    try
                                    {
                                        dataElement.Feld = node.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (Exception)
                                    {

                                        // A column without a Name child is skipped without taking
                                        // a position.
                                        continue;
                                    }

                                    // A repeated column name makes Add throw; the catch below then
                                    // leaves the dictionary with the columns read so far and moves
                                    // on to the next Table.
                                    thirdPartyProvidersImport.Dict_Sachkonten.Add(dataElement.Feld, i);

                                    i++;
                                }

                            }
                            catch (Exception)
                            {

                                // Also reached when the table has no VariableLength element,
                                // because iterating a null node throws.
                                continue;
                            }

                        }

                        if ((element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("adressen.csv"))
                        {
                            XmlNode mainNode = element.SelectSingleNode("VariableLength");

                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in mainNode.ChildNodes)
                                {
                                    Datenfeld dataElement = new Datenfeld();

                                    try
                                    {
                                        dataElement.Feld = node.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (Exception)
                                    {

                                        continue;
                                    }

                                    // Filled the same way as the other tables, but stored on this
                                    // provider instead of on the import object, because only
                                    // Adressen uses it.
                                    DictAdressenIndexXml.Add(dataElement.Feld, i);

                                    i++;
                                }

                            }
                            catch (Exception)
                            {

                                continue;
                            }

                        }

                        if ((element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debitor.csv"))
                        {
                            XmlNode mainNode = element.SelectSingleNode("VariableLength");

                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in mainNode.ChildNodes)
                                {
                                    Datenfeld dataElement = new Datenfeld();

                                    try
                                    {
                                        dataElement.Feld = node.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (Exception)
                                    {

                                        continue;
                                    }

                                    // The URL test for "debitor.csv" does not match
                                    // "kreditor.csv", so customer and supplier columns stay apart.
                                    thirdPartyProvidersImport.Dict_Debitoren.Add(dataElement.Feld, i);

                                    i++;
                                }

                            }
                            catch (Exception)
                            {

                                continue;
                            }
                        }

                        if ((element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kreditor.csv"))
                        {
                            XmlNode mainNode = element.SelectSingleNode("VariableLength");

                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in mainNode.ChildNodes)
                                {
                                    Datenfeld dataElement = new Datenfeld();

                                    try
                                    {
                                        dataElement.Feld = node.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (Exception)
                                    {

                                        continue;
                                    }

                                    thirdPartyProvidersImport.Dict_Kreditoren.Add(dataElement.Feld, i);

                                    i++;
                                }

                            }
                            catch (Exception)
                            {

                                continue;
                            }
                        }

                        if ((element.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungen.csv"))
                        {
                            XmlNode mainNode = element.SelectSingleNode("VariableLength");

                            try
                            {
                                int i = 0;
                                foreach (XmlNode node in mainNode.ChildNodes)
                                {
                                    Datenfeld dataElement = new Datenfeld();

                                    try
                                    {
                                        dataElement.Feld = node.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (Exception)
                                    {

                                        continue;
                                    }

                                    // Unlike the other tables, a failure here is swallowed with no
                                    // continue; since this is the last test in the loop, the
                                    // effect is the same.
                                    thirdPartyProvidersImport.Dict_Buchungen.Add(dataElement.Feld, i);

                                    i++;
                                }

                            }
                            catch (Exception)
                            {

                            }
                        }
                    }
                }
                catch (Exception exc)
                {
                    // Shown when index.xml cannot be loaded or a Table lacks a URL; the
                    // dictionaries keep whatever was added before the failure.
                    MessageBox.Show(exc.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

            }
            else
            {
                MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            buchungsDateien.Clear();
        }

    }
    /// <summary>
    /// Reads adressen.csv into DictAdressen keyed by the normalised source account number. Rows are
    /// skipped when index.xml gives no KONTO column. On an exception the user's answer decides
    /// whether to skip the row ("OK") or stop reading and keep what was loaded.
    /// </summary>
    private void Adressen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        // Replaced on every run, so addresses from an earlier import do not leak into this one.
        DictAdressen = new Dictionary<string, Personenkonto>();
        // PrepareData splits each line on semicolons using the provider encoding; each array is
        // one row of fields.
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;

            Personenkonto personenkonto = new Personenkonto();

            try
            {
                personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                // Without a KONTO column there is no key, so every row is skipped and DictAdressen
                // stays empty.
                if (DictAdressenIndexXml.TryGetValue("KONTO", out int spalte))
                {
                    personenkonto.AltKonto = felder[spalte].Replace("\"", "");

                    if (double.TryParse(personenkonto.AltKonto, out double result))
                    {
                        personenkonto.AltKonto = result.ToString();
                    }
                }
                else
                {
                    continue;
                }

                if (DictAdressenIndexXml.TryGetValue("STRASSE", out spalte))
                {
                    personenkonto.STRASSE = felder[spalte].Replace("\"", "");
                }

                if (DictAdressenIndexXml.TryGetValue("LK", out spalte))
                {
                    // Every "DE" in the country text is shortened to "D", so "DE" becomes "D".
                    personenkonto.LAND = felder[spalte].Replace("\"", "").Replace("DE", "D");

                    // The ISO code is only set for two-letter values, so "DE" is kept as "DE" here
                    // while LAND holds "D".
                    if (felder[spalte].Replace("\"", "").Length == 2)
                    {
                        personenkonto.LandIsoCode = felder[spalte].Replace("\"", "");
                    }
                }

                if (DictAdressenIndexXml.TryGetValue("PLZ", out spalte))
                {
                    personenkonto.PLZ = felder[spalte].Replace("\"", "");
                }

                if (DictAdressenIndexXml.TryGetValue("ORT", out spalte))
                {
                    personenkonto.ORT = felder[spalte].Replace("\"", "");
                }
                // The key is the account text with quotes removed, normalised the same way as in
                // Debitoren and Kreditoren; a duplicate key makes Add throw and goes to the error
                // prompt.
                DictAdressen.Add(personenkonto.AltKonto, personenkonto);
            }
            catch (Exception ex)
            {
                // zeile counts rows from 1, including skipped ones, so the prompt can name the
                // failing row.
                if (personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
    }
    /// <summary>
    /// Builds customer master accounts from debitor.csv. Each source number is normalised,
    /// converted through the old chart, scaled by the multiplier and range-checked. Address fields
    /// are copied from DictAdressen, and the result is sorted by converted account number. Rejected
    /// accounts go to the shared hint list on the ThirdPartyProvidersImport type; an out-of-range
    /// account that the user does not confirm stops the whole reader.
    /// </summary>
    private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;

            Personenkonto personenkonto = new Personenkonto();

            try
            {
                personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO", out int spalte))
                {
                    personenkonto.AltKonto = felder[spalte].Replace("\"", "");

                    // Round-tripping through double drops leading zeros and similar formatting, so
                    // "01200" becomes "1200"; the same form is used as the address key below.
                    if (double.TryParse(personenkonto.AltKonto, out double result))
                    {
                        personenkonto.AltKonto = result.ToString();
                    }

                    // The converter maps the source number to the target chart; a non-numeric
                    // result means no mapping was found.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    // When the chart change is not active, the unmapped account is marked rejected
                    // and listed for the user; when it is active it is dropped silently.
                    if (!double.TryParse(personenkonto.KONTO, out double _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                        }

                        continue;
                    }
                    // Scales the number to the target length, for example "10000" with multiplier
                    // 10 becomes "100000"; a multiplier of 0 or 1 leaves it unchanged.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The converted number must lie in the target customer range, both ends
                    // inclusive; for example with a range of 10000 to 69999, 70000 is refused.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // OK lists the account as a hint and moves on; any other answer ends the
                        // reader without sorting the list.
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
                    continue;
                }

                // Looked up by the normalised source number, not by the converted one, because
                // DictAdressen is keyed by source numbers.
                if (DictAdressen != null && DictAdressen.ContainsKey(personenkonto.AltKonto))
                {
                    personenkonto.STRASSE = DictAdressen[personenkonto.AltKonto].STRASSE;
                    personenkonto.PLZ = DictAdressen[personenkonto.AltKonto].PLZ;
                    personenkonto.ORT = DictAdressen[personenkonto.AltKonto].ORT;
                    personenkonto.LAND = DictAdressen[personenkonto.AltKonto].LAND;
                }

                // Without a NAME column the short name and description stay unset; with an empty
                // name a placeholder text is used.
                if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NAME", out spalte))
                {
                    personenkonto.KURZBEZ = felder[spalte].Replace("\"", "");

                    if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                    {
                        personenkonto.KURZBEZ = "automatische Anlage";
                    }

                    personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                }

                // Only accounts that passed conversion and the range check reach the master list.
                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

            }
            catch (Exception ex)
            {
                if (personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
        // The sort converts every KONTO to Int64, so all listed accounts must hold integer text;
        // this holds because only numeric, range-checked numbers are added.
        thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy((Personenkonto k) => Convert.ToInt64(k.KONTO)).ToList();
    }
    /// <summary>
    /// Supplier counterpart of Debitoren, reading kreditor.csv with the supplier column map and the
    /// supplier range, and adding to the supplier master list.
    /// </summary>
    private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;

            Personenkonto personenkonto = new Personenkonto();

            try
            {
                personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO", out int spalte))
                {
                    personenkonto.AltKonto = felder[spalte].Replace("\"", "");

                    if (double.TryParse(personenkonto.AltKonto, out double result))
                    {
                        personenkonto.AltKonto = result.ToString();
                    }

                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                    // Same rejection rule as for customers: the account is listed as a hint only
                    // when the chart change is off.
                    if (!double.TryParse(personenkonto.KONTO, out double _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            personenkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                        }

                        continue;
                    }
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // Range check against the target supplier range, both ends inclusive.
                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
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
                    continue;
                }

                // Suppliers take their address from the same DictAdressen as customers, keyed by
                // the normalised source number.
                if (DictAdressen != null && DictAdressen.ContainsKey(personenkonto.AltKonto))
                {
                    personenkonto.STRASSE = DictAdressen[personenkonto.AltKonto].STRASSE;
                    personenkonto.PLZ = DictAdressen[personenkonto.AltKonto].PLZ;
                    personenkonto.ORT = DictAdressen[personenkonto.AltKonto].ORT;
                    personenkonto.LAND = DictAdressen[personenkonto.AltKonto].LAND;
                }

                if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NAME", out spalte))
                {
                    personenkonto.KURZBEZ = felder[spalte].Replace("\"", "");

                    if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                    {
                        personenkonto.KURZBEZ = "automatische Anlage";
                    }

                    personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                }

                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

            }
            catch (Exception ex)
            {
                if (personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
        // Sorted by numeric account number, which requires integer text in every KONTO.
        thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy((Personenkonto k) => Convert.ToInt64(k.KONTO)).ToList();
    }
    /// <summary>
    /// Builds general ledger accounts from sachkto.csv. A converted number holding a '.' or ',' is
    /// split into main account and sub-account, and the sub-account is built through Unterkonto.
    /// Both lists are sorted by numeric account at the end. Rejected accounts are flagged but added
    /// to no list.
    /// </summary>
    private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;

            Sachkonto sachkonto = new Sachkonto();
            // A new Unterkonto per row; it is added below only when UnterkontoSachkontoErmitteln
            // marked it with the sub-account record type.
            Unterkonto uk = new Unterkonto();

            try
            {
                sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                // Source numbers are normalised through double before conversion, for example
                // "04400" becomes "4400".
                if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO", out int spalte))
                {
                    sachkonto.AltKonto = felder[spalte].Replace("\"", "");

                    if (double.TryParse(sachkonto.AltKonto, out double result))
                    {
                        sachkonto.AltKonto = result.ToString();
                    }

                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // Accounts without a numeric mapping are skipped; unlike customers and
                    // suppliers, they are not put on a hint list.
                    if (!double.TryParse(sachkonto.KONTO, out double _))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                        }

                        continue;
                    }
                }
                else
                {
                    continue;
                }

                // Splitting into sub-accounts is only attempted when a NAME column exists.
                if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NAME", out spalte))
                {
                    sachkonto.KURZBEZ = felder[spalte].Replace("\"", "");
                    sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;

                    // Empty names get a placeholder so the account never has a blank description.
                    if (string.IsNullOrEmpty(sachkonto.KURZBEZ))
                    {
                        sachkonto.KURZBEZ = "ohne Bezeichnung";
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }

                    string[] numbers;

                    var onUk = true;

                    // The point is checked before the comma, so a number holding both is split at
                    // the point.
                    if (sachkonto.KONTO.Contains('.'))
                    {
                        numbers = sachkonto.KONTO.Split('.');
                    }
                    else
                        if (sachkonto.KONTO.Contains(','))
                    {
                        numbers = sachkonto.KONTO.Split(',');
                    }
                    else
                    {
                        numbers = new string[0];
                    }
                    // For example "4400.1" gives main account "4400" and sub-account "1"; the
                    // sub-account takes over the description, and the main account's names are
                    // cleared.
                    if (numbers.Length > 1)
                    {
                        sachkonto.KONTO = numbers[0];
                        // Needs a numeric new client number, otherwise Convert.ToInt64 throws and
                        // the row goes to the error prompt.
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, numbers[1], sachkonto.BEZEICHNUNG, numbers[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                }

                // Numbers are only extended to the target length when the account is numeric.
                if (double.TryParse(sachkonto.KONTO, out double _))
                {
                    sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                }

                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                // The sub-account is only kept when UnterkontoSachkontoErmitteln set its record
                // type to "UK".
                if (uk.SATZARTUKTO == "UK")
                {
                    thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                }
            }
            catch (Exception ex)
            {
                // OK skips the failing row; any other answer stops the reader, leaving both lists
                // unsorted.
                if (sachkonto.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
        // Both sorts need integer text in KONTO, which is why split accounts keep only the main
        // part.
        thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy((Sachkonto k) => Convert.ToInt64(k.KONTO)).ToList();
        thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy((Unterkonto k) => Convert.ToInt64(k.KONTO)).ToList();
    }
    /// <summary>
    /// Reads bookings with one-sided account mapping. Each debit account is converted, the raw
    /// credit account is kept in BU_FREIESFELD1 and its converted form in BU_FREIESFELD2, and the
    /// posting is booked against the clearing account unless it is an opening balance that touches
    /// the balance-carryforward account.
    /// </summary>
    private void Verrechnungskonto(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;
            Buchung buchung = new Buchung();

            Unterkonto uk = new Unterkonto();

            try
            {
                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                buchung.KennungEB = string.Empty;
                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHNR", out int spalte))
                {
                    buchung.Buchungssatznummer = felder[spalte].Replace("\"", "");
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_S", out spalte))
                {
                    buchung.AltKonto = felder[spalte].Replace("\"", "");

                    // A row whose debit account field reads "kontonr" is a header line and is
                    // skipped.
                    if (buchung.AltKonto.ToLower().Equals("kontonr"))
                    {
                        continue;
                    }

                    if (double.TryParse(buchung.AltKonto, out double result))
                    {
                        buchung.AltKonto = result.ToString();
                    }

                    // Numeric accounts are checked in integer form, for example "1200" stays
                    // "1200", so the skip list matches whatever the number's formatting.
                    bool isSkipKonto = false;
                    if (double.TryParse(buchung.AltKonto, out result))
                    {
                        isSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());
                    }
                    else
                    {
                        isSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (isSkipKonto)
                    {
                        continue;
                    }

                    // Ermitteln_Konto sets Abgelehnt when no mapping exists; such rows are dropped
                    // here without a hint.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (buchung.Abgelehnt)
                    {
                        continue;
                    }
                }
                else
                {
                    continue;
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_H", out spalte))
                {
                    // Every "x" is removed from the credit account, for example "x1200" becomes
                    // "1200"; the cleaned raw value is kept in BU_FREIESFELD1.
                    buchung.AltGegenkonto = felder[spalte].Replace("\"", "").Replace("x", string.Empty);
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

                    // An empty credit account falls back to the target clearing account number.
                    if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                    {
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    if (double.TryParse(buchung.AltGegenkonto, out double result))
                    {
                        buchung.AltGegenkonto = result.ToString();
                    }

                    // BU_FREIESFELD2 holds the converted credit account; it is used below only for
                    // opening balances.
                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out spalte))
                {
                    // Amounts are in hundredths, so "12345" becomes 123.45; a missing or empty
                    // amount leaves 0.
                    if (!string.IsNullOrEmpty(felder[spalte].Replace("\"", "")))
                    {
                        buchung.BETRAG = Convert.ToDouble(felder[spalte].Replace("\"", "")) / 100.0;
                    }
                }

                // Zero-amount rows are dropped.
                if (buchung.BETRAG == 0.0)
                {
                    continue;
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG", out spalte))
                {
                    buchung.BELEGNR = felder[spalte].Replace("\"", "");
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BEDATUM", out spalte))
                {
                    // The document date is read as DDMMYYYY; an empty value drops the row, and a
                    // value shorter than eight characters throws and goes to the error prompt.
                    var belegdatum = felder[spalte].Replace("\"", string.Empty);

                    if (!string.IsNullOrEmpty(belegdatum))
                    {
                        string tag = belegdatum.Substring(0, 2);
                        string monat = belegdatum.Substring(2, 2);
                        string jahr = belegdatum.Substring(4, 4);

                        buchung.BELEGDATUM = tag + "." + monat + "." + jahr;

                        // A date that does not parse is replaced by the fiscal-year start; a valid
                        // one is passed on for checking against the fiscal year.
                        if (DateTime.TryParse(buchung.BELEGDATUM, out DateTime result))
                        {
                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }
                        else
                        {
                            buchung.BELEGDATUM = faktoren.Wj_Beginn;
                        }

                    }
                    else
                    {
                        continue;
                    }

                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out spalte))
                {
                    // Semicolons are removed from the text, and a text equal to "eb wert" in any
                    // case marks the row as an opening balance.
                    buchung.BUCHUNGSTEXT = felder[spalte].Replace("\"", "").Replace(";", "");
                    if (buchung.BUCHUNGSTEXT.ToLower().Equals("eb wert"))
                    {
                        buchung.KennungEB = "true";
                    }
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out spalte))
                {
                    // The month is taken from the third and fourth characters, for example "0103"
                    // gives month 3; month 0 is treated as month 1 so that BuchungsMonat gets a
                    // valid month.
                    buchung.WjMonat = Convert.ToInt32(felder[spalte].Replace("\"", "").Substring(2, 2));
                    if (buchung.WjMonat == 0)
                    {
                        buchung.WjMonat = 1;
                    }
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                }

                // Opening balances take posting key 7 and copy the amount into BetragSaldovortrag;
                // everything else takes key 4 against the clearing account.
                if (buchung.KennungEB.Equals("true"))
                {
                    buchung.BUCHUNGSSL = "7";

                    buchung.BetragSaldovortrag = buchung.BETRAG;

                    // When the debit account is the ledger carryforward account, it is swapped for
                    // the carryforward account that matches the credit account's range: up to the
                    // ledger maximum keeps the ledger one, below the supplier start gives the
                    // customer one, otherwise the supplier one.
                    if (Convert.ToInt64(Convert.ToDouble(buchung.KONTO)) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        if (!string.IsNullOrEmpty(buchung.BU_FREIESFELD2))
                        {
                            if (int.TryParse(buchung.BU_FREIESFELD2, out int result))
                            {
                                if (result <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    buchung.KONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                }
                                else
                                if (result < faktoren.Neu_Skr_Von_Kreditoren)
                                {
                                    buchung.KONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                }
                                else
                                {
                                    buchung.KONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                }
                            }
                        }
                        // The converted credit account becomes the contra account only in this
                        // branch.
                        buchung.GEGENKONTO = buchung.BU_FREIESFELD2;
                    }
                    else
                    if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        // Mirror case: the credit account is the carryforward account, so the
                        // contra account gets the carryforward account that matches the debit
                        // account's range.
                        if (!string.IsNullOrEmpty(buchung.BU_FREIESFELD2))
                        {
                            if (int.TryParse(buchung.BU_FREIESFELD2, out int result))
                            {
                                if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                }
                                else
                                if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                }
                                else
                                {
                                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                }
                            }
                        }
                    }
                    else
                    {
                        // Opening balances that touch no carryforward account are posted like
                        // ordinary rows against the clearing account.
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                }
                else
                {
                    buchung.BUCHUNGSSL = "4";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                }

                // A posting against itself has no effect and is dropped.
                if (buchung.KONTO.Equals(buchung.GEGENKONTO))
                {
                    continue;
                }

                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

            }
            catch (Exception ex)
            {
                if (buchung.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
    }
    /// <summary>
    /// Reads buchungen.csv with both sides mapped: debit and credit accounts are each converted,
    /// and the posting is kept with its own contra account. Opening balances on a carryforward
    /// account are redirected to the carryforward account that matches the other side's range.
    /// Postings with an unmapped contra account go to the shared hint list. Every row runs through
    /// the same error prompt as the master data readers.
    /// </summary>
    private void Buchungen_BSL4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> zeilen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
        int zeile = 0;

        foreach (string[] felder in zeilen)
        {
            zeile++;
            Buchung buchung = new Buchung();

            Unterkonto uk = new Unterkonto();

            try
            {
                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                buchung.KennungEB = string.Empty;
                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHNR", out int spalte))
                {
                    buchung.Buchungssatznummer = felder[spalte].Replace("\"", "");
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_S", out spalte))
                {
                    buchung.AltKonto = felder[spalte].Replace("\"", "");

                    // Header rows are recognised by the debit account field reading "kontonr".
                    if (buchung.AltKonto.ToLower().Equals("kontonr"))
                    {
                        continue;
                    }

                    if (double.TryParse(buchung.AltKonto, out double result))
                    {
                        buchung.AltKonto = result.ToString();
                    }

                    bool isSkipKonto = false;
                    // Numeric accounts are handed to the skip list in integer form, so formatting
                    // differences do not defeat the match.
                    if (double.TryParse(buchung.AltKonto, out result))
                    {
                        isSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());
                    }
                    else
                    {
                        isSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (isSkipKonto)
                    {
                        continue;
                    }

                    // Rows whose debit account cannot be mapped are dropped without a hint.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();
                    if (buchung.Abgelehnt)
                    {
                        continue;
                    }
                }
                else
                {
                    continue;
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_H", out spalte))
                {
                    // Every "x" is removed before normalising, for example "x1200" becomes "1200".
                    buchung.AltGegenkonto = felder[spalte].Replace("\"", "").Replace("x", string.Empty);

                    if (double.TryParse(buchung.AltGegenkonto, out double result))
                    {
                        buchung.AltGegenkonto = result.ToString();
                    }

                    // The contra account goes through the same mapping as the debit account, with
                    // the same Unterkonto object.
                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk).ToString();
                    // For an unmapped contra account, the contra values are copied into the
                    // account fields so that the hint list shows the account that failed.
                    if (buchung.Abgelehnt)
                    {
                        buchung.AltKonto = buchung.AltGegenkonto;
                        buchung.KONTO = buchung.GEGENKONTO;

                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out spalte))
                {
                    if (!string.IsNullOrEmpty(felder[spalte].Replace("\"", "")))
                    {
                        // The amount is stored in hundredths, for example "12345" gives 123.45;
                        // empty or zero rows are skipped just below.
                        buchung.BETRAG = Convert.ToDouble(felder[spalte].Replace("\"", "")) / 100.0;
                    }
                }

                if (buchung.BETRAG == 0.0)
                {
                    continue;
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG", out spalte))
                {
                    buchung.BELEGNR = felder[spalte].Replace("\"", "");
                }

                // Same document date rule as above: DDMMYYYY, empty drops the row, unparsable
                // falls back to the fiscal-year start.
                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BEDATUM", out spalte))
                {
                    var belegdatum = felder[spalte].Replace("\"", string.Empty);

                    if (!string.IsNullOrEmpty(belegdatum))
                    {
                        string tag = belegdatum.Substring(0, 2);
                        string monat = belegdatum.Substring(2, 2);
                        string jahr = belegdatum.Substring(4, 4);

                        buchung.BELEGDATUM = tag + "." + monat + "." + jahr;

                        if (DateTime.TryParse(buchung.BELEGDATUM, out DateTime result))
                        {
                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }
                        else
                        {
                            buchung.BELEGDATUM = faktoren.Wj_Beginn;
                        }

                    }
                    else
                    {
                        continue;
                    }

                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out spalte))
                {
                    buchung.BUCHUNGSTEXT = felder[spalte].Replace("\"", "").Replace(";", "");
                    if (buchung.BUCHUNGSTEXT.ToLower().Equals("eb wert"))
                    {
                        buchung.KennungEB = "true";
                    }
                }

                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out spalte))
                {
                    // The month is read from the third and fourth characters of PERIODE, and 0
                    // becomes 1, before the posting date and calendar year and month are derived
                    // from it.
                    buchung.WjMonat = Convert.ToInt32(felder[spalte].Replace("\"", "").Substring(2, 2));
                    if (buchung.WjMonat == 0)
                    {
                        buchung.WjMonat = 1;
                    }
                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                }

                // Only rows marked as opening balances take key 7; all others take key 4 and keep
                // their mapped contra account.
                if (buchung.KennungEB.Equals("true"))
                {
                    buchung.BUCHUNGSSL = "7";

                    buchung.BetragSaldovortrag = buchung.BETRAG;

                    // Both accounts must be integer text here, which the mapping step ensures; for
                    // example with a ledger maximum of 9999 and a supplier start of 70000, a
                    // contra account of 10500 picks the customer carryforward account.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        if (Convert.ToInt64(buchung.GEGENKONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.KONTO = faktoren.Neu_Skr_Sv_Sach + "";
                        }
                        else
                        if (Convert.ToInt64(buchung.GEGENKONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            buchung.KONTO = faktoren.Neu_Skr_Sv_Deb + "";
                        }
                        else
                        {
                            buchung.KONTO = faktoren.Neu_Skr_Sv_Kred + "";
                        }
                    }
                    else
                    if (Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // Mirror case: the contra account is the ledger carryforward account, so
                        // it is replaced by the one that matches the debit account's range.
                        if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach + "";
                        }
                        else
                        if (Convert.ToInt64(buchung.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb + "";
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred + "";
                        }
                    }
                }
                else
                {
                    buchung.BUCHUNGSSL = "4";
                }

                // After redirection both sides can point at the same account; such postings are
                // dropped.
                if (buchung.KONTO.Equals(buchung.GEGENKONTO))
                {
                    continue;
                }

                // ListeBuchung is not sorted here, so postings keep their file order.
                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

            }
            catch (Exception ex)
            {
                // OK skips the row; any other answer stops reading, keeping the postings added so
                // far.
                if (buchung.ErrorResult(ex, zeile).ToString() == "OK")
                {
                    continue;
                }

                return;
            }
        }

        zeilen.Clear();
    }

    /// <summary>
    /// All CSV reads in this provider use Windows code page 1252 unless a caller replaces this
    /// encoding.
    /// </summary>
    public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

}
