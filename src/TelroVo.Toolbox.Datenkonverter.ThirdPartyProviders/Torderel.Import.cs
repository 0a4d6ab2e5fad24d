/*
 * Imports one export folder. It finds four CSV files by name, maps the column names of each file
 * to column positions, and then reads the enabled parts in a fixed order. DatenEinlesen first
 * records the file paths and may gather documents. It then fills the column dictionaries on the
 * shared ThirdPartyProvidersImport and refreshes the booking circles. After that it runs the
 * general ledger accounts, then the collective accounts together with personal accounts, then
 * postings, balance lists and asset accounting. Sachkonten and Verdichtungskonten also fill
 * class-level dictionaries, such as Dict_Kontenart, Dict_Steuerkonten and Dict_Verdichtung, that
 * other steps of the class can read.
 */
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    // 11.12.2019
    // Quellform Torderel
    // Datenschema 1.5

    public partial class Torderel : IThirdPartyProvider
    {
        // 18.12.2024 - Pfade prüfen
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The dictionary is replaced with an empty one on every call, so balance comparisons
            // from an earlier import run are not carried into this one.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            // Pfade
            string pathSachkonten = string.Empty;
            // Each path stays empty when its file is not found during the scan, and every later
            // step tests for an empty path and then skips its work.
            string pathPersonenkonten = string.Empty;
            string pathBuchungen = string.Empty;
            string pathSaldenliste = string.Empty;
            string pathBelege = string.Empty;

            // The search covers every subfolder. If the same file name occurs in several folders,
            // the path enumerated last overwrites the earlier ones. For the posting log, the
            // document step below can run once for each copy found.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(file);

                // Matching is done on the lowercased file name only, so "SachkontenStamm.CSV" in
                // any subfolder is recognised in the same way as "sachkontenstamm.csv".
                string fik = fi.Name.ToLower();

                // The first three files must match the whole name exactly. The balance list is
                // matched with Contains, so a name such as "2019_mvz.csv" is accepted too, but
                // only when balance lists are selected.
                if (fik.Equals("sachkontenstamm.csv"))
                    pathSachkonten = fi.FullName;
                else if (fik.Equals("debitorenkreditorenstammdaten.csv"))
                    pathPersonenkonten = fi.FullName;
                else if (fik.Equals("buchungssatzprotokoll.csv"))
                {
                    // The posting log path is kept in every processing mode, because
                    // Verdichtungskonten also reads it when postings are built from the balance
                    // list.
                    pathBuchungen = fi.FullName;

                    // Only mode 0, line-by-line postings, passes a document folder on. In that
                    // mode the folder path is set even if the folder does not exist, and
                    // Buchungen_Matching_Zeilenweise receives it as it is.
                    if (faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // The documents are expected in a subfolder named "Belege" that sits next
                        // to the posting log, for example ".../Export/Belege" for
                        // ".../Export/buchungssatzprotokoll.csv".
                        pathBelege = Path.Combine(fi.DirectoryName, "Belege");

                        try
                        {
                            // Documents are gathered as soon as the posting log is found, while
                            // the scan is still running and before the column dictionaries are
                            // built. This happens only when document processing is switched on and
                            // the folder exists.
                            if (faktoren.Dokumente_Aufbereiten && Directory.Exists(pathBelege))
                                thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                        }
                        catch (System.Exception ex)
                        {
                            // A failure while gathering documents is only shown to the user. The
                            // scan and the rest of the import continue.
                            MessageBox.Show(ex.Message, "Hinweis Import Belege", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if (fik.Contains("mvz.csv") && faktoren.Chk_Saldenlisten)
                    pathSaldenliste = fi.FullName;
            }

            // Dict's vorbereiten und ggfs. Listen löschen
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Buchungskreise in Import einlesen
            Buchungskreis.Buchungskreise_Neu_Ermitteln(faktoren);

            // Sachkonten
            if (faktoren.Chk_Sachkonten)
            {
                // A missing chart of accounts file is skipped without any message, unlike a
                // missing balance list further down.
                if (!string.IsNullOrEmpty(pathSachkonten))
                {
                    Sachkonten(pathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Personal accounts are read once when either debtors or creditors are selected. The
            // split between the two is not made at this point.
            if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
            {
                if (!string.IsNullOrEmpty(pathPersonenkonten))
                {
                    // The Buchungssatzprotokoll path may still be empty here if that file was
                    // absent; Verdichtungskonten is then skipped, so the collective
                    // accounts and skip list depend on the posting file even when only
                    // customer/vendor accounts are chosen.
                    if (!string.IsNullOrEmpty(pathBuchungen))
                        Verdichtungskonten(pathBuchungen, faktoren, kontenrahmen_Alt);
                    // When the posting log exists, Verdichtungskonten has cleared and refilled
                    // Dict_Verdichtung and the skip list of the old chart of accounts by this
                    // point. Without the posting log, both keep whatever they held before.
                    Personenkonten(pathPersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Postings depend on Aufbereitung_Buchungssatz. Mode 0 reads the posting log line by
            // line together with the document folder, mode 1 derives postings from the balance
            // list, and any other value imports no postings at all.
            if (faktoren.Chk_Buchungen)
            {
                if (faktoren.Aufbereitung_Buchungssatz == 0)
                {
                    if (!string.IsNullOrEmpty(pathBuchungen))
                    {
                        Buchungen_Matching_Zeilenweise(pathBuchungen, pathBelege, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                }
                else if (faktoren.Aufbereitung_Buchungssatz == 1)
                {
                    // pathSaldenliste is only set during the scan when Chk_Saldenlisten is on. In
                    // mode 1 with balance lists switched off, this step therefore finds no file
                    // and silently imports no postings.
                    if (!string.IsNullOrEmpty(pathSaldenliste))
                    {
                        Buchungen_Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                }
            }

            // Saldenlisten (wenn MVZ für Saldenlisten gewählt wird muss sie hier gelesen werden -vorher ans Ende der Buchungsaufbereitung)
            if (faktoren.Chk_Saldenlisten)
            {
                if (!string.IsNullOrEmpty(pathSaldenliste))
                {
                    // In mode 1 with balance lists switched on, the same mvz file is read twice:
                    // once above to build postings and once here as a balance list.
                    Saldenlisten(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                else
                {
                    // Of all the files, only the balance list reports its absence to the user.
                    // Every other missing file is skipped without a message.
                    MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }

            if (faktoren.Chk_Anlagenbuchhaltung)
            {
                // Asset accounting uses no path from the scan. It gets only the settings and the
                // old chart of accounts.
                AnlagenbuchhaltungKopieren(faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Builds, for each of the four CSV files, a map from column name to zero-based column
        /// position. It reads index.xml first and falls back to index.csv. All four dictionaries
        /// are replaced at the start, so if no index is found they stay empty, and Sachkonten then
        /// skips every row because "Ktonr" cannot be found.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            // The name is resolved against the folder of the first index.csv found below, not
            // against the import root.
            string pathSymbolIndex = "index.xml";

            // The list only serves to find the first index.csv; its folder anchors the XML lookup.
            List<string> listpath = new List<string>();

            // Only the first index.csv that is found decides the folder in which index.xml is
            // looked for. If index.xml is missing there, loading it throws and index.csv is read
            // instead. If no index.csv exists anywhere, the four field dictionaries stay empty and
            // the error message further down is shown.
            listpath = Directory.EnumerateFiles(faktoren.Path_Import, "index.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            // With no index.csv anywhere, the XML file is not looked for at all, even if an
            // index.xml exists in the folder.
            if (listpath.Count > 0)
            {
                // A DirectoryInfo built from the file path has the file's folder as Parent. For
                // example, ".../Export/index.csv" gives ".../Export".
                DirectoryInfo di = new DirectoryInfo(listpath.First());
                di = di.Parent;

                // The document is created empty here and only filled by Load below, inside the try
                // that guards the switch to the fallback.
                XmlDocument xmlMain = new();

                try
                {
                    // Any exception that reaches the outer catch switches to index.csv, for
                    // example a missing or malformed index.xml, or a Table without a URL child.
                    // Entries already added before the failure stay in the dictionaries, and the
                    // fallback only adds names that are not present yet.
                    xmlMain.Load(Path.Combine(di.FullName, pathSymbolIndex));

                    XmlNode root = xmlMain.DocumentElement;
                    // The XPath picks every Table element at any depth below any Media element.
                    // Each Table is matched to a file by its URL child, and its VariableLength
                    // children list the columns in order.
                    XmlNodeList itemNodes = root.SelectNodes("//Media//Table");

                    foreach (XmlNode node in itemNodes)
                    {
                        // Index-Datei/Sachkonten
                        if (node.SelectSingleNode("URL").InnerText?.ToLower() == "sachkontenstamm.csv")
                        {
                            // When a Table has no VariableLength element, this is null. The loop
                            // below then throws, and the catch moves on to the next Table.
                            XmlNode variableLength = node.SelectSingleNode("VariableLength");

                            try
                            {
                                // Alle Felder einlesen
                                int sachindex = 0;
                                // Positions follow document order. For children named Ktonr, Text,
                                // Ktonr and IFktBeschr, the map becomes Ktonr 0, Text 1 and
                                // IFktBeschr 3.
                                foreach (XmlNode feld in variableLength.ChildNodes)
                                {
                                    Datenfeld df = new Datenfeld();

                                    try
                                    {
                                        df.Feld = feld.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (System.Exception)
                                    {
                                        // A child without a Name element, including an XML comment
                                        // node, is skipped before the counter advances. It
                                        // therefore takes no position, and the fields after it
                                        // move down by one.
                                        continue;
                                    }

                                    // A repeated field name keeps its first position but
                                    // still advances the counter, so every later field keeps
                                    // the index of its actual column.
                                    if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(df.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Feld, sachindex);
                                    }

                                    sachindex++;
                                }
                            }
                            catch (System.Exception)
                            {
                                // Skips to the next Table and keeps the fields already mapped for
                                // this file.
                                continue;
                            }
                        }

                        // Index-Datei/Personenkonten
                        if (node.SelectSingleNode("URL").InnerText?.ToLower() == "debitorenkreditorenstammdaten.csv")
                        {
                            // Same reading as for the chart of accounts. Each file has its own
                            // counter starting at zero, so positions never carry over from one
                            // Table to the next.
                            XmlNode variableLength = node.SelectSingleNode("VariableLength");

                            try
                            {
                                // Alle Felder einlesen
                                int persindex = 0;
                                foreach (XmlNode feld in variableLength.ChildNodes)
                                {
                                    Datenfeld df = new();

                                    try
                                    {
                                        df.Feld = feld.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (System.Exception)
                                    {
                                        continue;
                                    }

                                    if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(df.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Personenkonten.Add(df.Feld, persindex);
                                    }

                                    persindex++;
                                }
                            }
                            catch (System.Exception)
                            {
                                continue;
                            }
                        }

                        // Index-Datei/Buchungssatzprotokoll
                        if (node.SelectSingleNode("URL").InnerText?.ToLower() == "buchungssatzprotokoll.csv")
                        {
                            // The posting log columns are mapped the same way into Dict_Buchungen.
                            XmlNode variableLength = node.SelectSingleNode("VariableLength");

                            try
                            {
                                // Alle Felder einlesen
                                int buchindex = 0;
                                foreach (XmlNode feld in variableLength.ChildNodes)
                                {
                                    Datenfeld df = new();

                                    try
                                    {
                                        df.Feld = feld.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (System.Exception)
                                    {
                                        continue;
                                    }

                                    if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(df.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, buchindex);
                                    }

                                    buchindex++;
                                }
                            }
                            catch (System.Exception)
                            {
                                continue;
                            }
                        }

                        // Index-Datei/Saldenliste
                        if (node.SelectSingleNode("URL").InnerText?.ToLower() == "mvz.csv")
                        {
                            // The balance list is matched by its exact URL "mvz.csv" here, while
                            // the folder scan accepts any file name containing it.
                            XmlNode variableLength = node.SelectSingleNode("VariableLength");

                            try
                            {
                                // Alle Felder einlesen
                                int saldenindex = 0;
                                foreach (XmlNode feld in variableLength.ChildNodes)
                                {
                                    Datenfeld df = new();

                                    try
                                    {
                                        df.Feld = feld.SelectSingleNode("Name").InnerText;
                                    }
                                    catch (System.Exception)
                                    {
                                        continue;
                                    }

                                    if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(df.Feld))
                                    {
                                        thirdPartyProvidersImport.Dict_Saldenliste.Add(df.Feld, saldenindex);
                                    }

                                    saldenindex++;
                                }
                            }
                            catch (System.Exception)
                            {
                            }
                        }
                    }
                }
                catch (System.Exception)
                {
                    // Wenn index.xml nicht gelesen werden kann, dann index.csv einlesen
                    List<string> listIndex = new List<string>();
                    // There is one list per file. Each list collects column names in the order
                    // their lines appear in index.csv, and the list position becomes the column
                    // index.
                    List<string> listSK = new List<string>();
                    List<string> listPK = new List<string>();
                    List<string> listBS = new List<string>();
                    List<string> listSA = new List<string>();

                    // The fallback searches again from the import root. It takes the first
                    // index.csv whose folder path does not contain "Lohn", which can be a
                    // different file from the one used to locate index.xml. If every match lies in
                    // such a folder, no lines are read and no dictionary is filled.
                    foreach (string pfad in Directory.EnumerateFiles(faktoren.Path_Import, "index.csv", System.IO.SearchOption.AllDirectories))
                    {
                        FileInfo fi = new FileInfo(pfad);

                        if (!fi.DirectoryName.Contains("Lohn"))
                        {
                            // The whole index is read with the same encoding field that
                            // Verdichtungskonten and Sachkonten use for the data files.
                            listIndex = File.ReadAllLines(fi.FullName, encoding).ToList();
                            break;
                        }
                    }

                    // Each line is parsed on its own. Field 0 names the data file and field 2
                    // holds the column name.
                    for (int i = 0; i < listIndex.Count; i++)
                    {
                        string[] items;

                        try
                        {
                            // The first attempt honours quoted fields. TextFieldParser throws on
                            // malformed quoting, and the line is then parsed again with quotes
                            // treated as plain text, which the Replace calls below remove.
                            using (System.IO.StringReader reader = new System.IO.StringReader(listIndex[i]))
                            {
                                using TextFieldParser parser = new TextFieldParser(reader);
                                parser.Delimiters = new string[] { ";" };
                                parser.TextFieldType = FieldType.Delimited;
                                parser.HasFieldsEnclosedInQuotes = true;
                                items = parser.ReadFields();
                            }
                        }
                        catch (System.Exception)
                        {
                            using (System.IO.StringReader reader = new StringReader(listIndex[i]))
                            {
                                using TextFieldParser parser = new TextFieldParser(reader);
                                parser.Delimiters = new string[] { ";" };
                                parser.TextFieldType = FieldType.Delimited;
                                parser.HasFieldsEnclosedInQuotes = false;
                                items = parser.ReadFields();
                            }
                        }

                        // Sachkontenstamm
                        if (items[0].Replace("\"", string.Empty).ToLower().Equals("sachkontenstamm.csv"))
                            listSK.Add(items[2].Replace("\"", string.Empty));
                        // Personenkontenstamm
                        else if (items[0].Replace("\"", string.Empty).ToLower().Equals("debitorenkreditorenstammdaten.csv"))
                            listPK.Add(items[2].Replace("\"", string.Empty));
                        // Buchungssatzprotokoll
                        else if (items[0].Replace("\"", string.Empty).ToLower().Equals("buchungssatzprotokoll.csv"))
                            listBS.Add(items[2].Replace("\"", string.Empty));
                        // Saldenliste
                        else if (items[0].Replace("\"", string.Empty).ToLower().Equals("mvz.csv"))
                            listSA.Add(items[2].Replace("\"", string.Empty));
                    }

                    // As in the XML path, a duplicate name here still uses up its position,
                    // because the index is taken from the loop counter and does not depend on
                    // how many names have been added.
                    for (int i = 0; i < listSK.Count; i++)
                    {
                        // These dictionaries use the default case-sensitive comparer, so a later
                        // lookup such as "Ktonr" only succeeds when the index spells it exactly
                        // that way.
                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(listSK[i]))
                            thirdPartyProvidersImport.Dict_Sachkonten.Add(listSK[i], i);
                    }

                    for (int i = 0; i < listPK.Count; i++)
                    {
                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(listPK[i]))
                            thirdPartyProvidersImport.Dict_Personenkonten.Add(listPK[i], i);
                    }

                    for (int i = 0; i < listBS.Count; i++)
                    {
                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(listBS[i]))
                            thirdPartyProvidersImport.Dict_Buchungen.Add(listBS[i], i);
                    }

                    for (int i = 0; i < listSA.Count; i++)
                    {
                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(listSA[i]))
                            thirdPartyProvidersImport.Dict_Saldenliste.Add(listSA[i], i);
                    }
                }

                listpath.Clear();
            }
            else
            {
                // Only a message is shown. The method returns normally, and DatenEinlesen goes on
                // with four empty dictionaries.
                MessageBox.Show("Keine index.xml oder index.csv gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Pairs personal accounts with their collective account by reading the posting log
        /// directly at fixed field positions 1, 2, 18 and 29, without using the column
        /// dictionaries. Dict_Verdichtung maps a personal account to its collective account, and
        /// every collective account found is also added to the skip list of the old chart of
        /// accounts.
        /// </summary>
        private void Verdichtungskonten(string pathBuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            List<string> listZeilen = new List<string>();

            // Lines are later split on every semicolon without quote handling, so a semicolon
            // inside a quoted text field shifts all later field positions.
            listZeilen = File.ReadAllLines(pathBuchungen, encoding).ToList();

            // Both targets are emptied first, so the result reflects only this posting log.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            Dict_Verdichtung.Clear();

            // Lines are grouped by the second field, then by the third, and each resulting group
            // yields at most one pair of personal account and collective account. Lines with
            // fewer than three fields are left out of the grouping.
            var GroupByProperty = listZeilen.Where(s => s.Split(';').Length > 2).GroupBy(s => s.Split(';').ElementAt(1));

            // The LINQ grouping is deferred, so the splitting and grouping actually run when the
            // foreach starts, inside this try. A header line forms its own group and adds nothing,
            // as long as its field 18 is no longer than the account length or is not numeric.
            try
            {
                foreach (var item in GroupByProperty)
                {
                    // Each group from the second field is split again by the third field. Every
                    // subgroup is evaluated on its own below.
                    var GroupByPropertyKonto = item.GroupBy(b => b.Split(';').ElementAt(2));

                    foreach (var month in GroupByPropertyKonto)
                    {
                        List<string> newList = new();

                        foreach (var monthItem in month)
                            newList.Add(monthItem.ToString());

                        string personenkonto = "0";
                        string verdichtungskonto = string.Empty;

                        // A line whose field 18 is longer than Alt_Skr_Laenge_Sachkonten supplies
                        // the personal account, and the last such line in the subgroup wins. With
                        // a length of 4, "10001" qualifies and "1200" does not. Dots count towards
                        // the length.
                        for (int i = 0; i < newList.Count; i++)
                        {
                            // Personenkonto
                            try
                            {
                                // A line with fewer than 19 fields makes ElementAt throw. That
                                // shows a "PersKto" message for the line, and the loop continues
                                // with the next line.
                                if (System.Convert.ToInt64(newList[i].Split(';').ElementAt(18).Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                                {
                                    personenkonto = newList[i].Split(';').ElementAt(18).ToString();

                                    // Dots are stripped only for the numeric checks; the stored
                                    // value keeps them. Any non-numeric text resets the account to
                                    // "0", so the group adds nothing below.
                                    if (!long.TryParse(personenkonto.Replace(".", string.Empty), out long val))
                                        personenkonto = "0";
                                }
                            }
                            catch (System.Exception ex)
                            {
                                // One message box appears for each short line, so a file with many
                                // short lines raises many dialogs.
                                MessageBox.Show(ex.Message, "PersKto");
                            }
                        }

                        //Verdichtungskonto
                        for (int i = 0; i < newList.Count; i++)
                        {
                            // A line whose field 29 is exactly 2 marks the collective account in
                            // field 18, and again the last marked line wins. A non-numeric field
                            // 29 or too few fields throw, and the line is ignored without a
                            // message.
                            try
                            {
                                if (System.Convert.ToInt64(newList[i].Split(';').ElementAt(29)) == 2)
                                {
                                    verdichtungskonto = newList[i].Split(';').ElementAt(18).ToString();

                                    if (!long.TryParse(verdichtungskonto.Replace(".", string.Empty), out long val))
                                        verdichtungskonto = "0";
                                }
                            }
                            catch (System.Exception)
                            {
                            }
                        }

                        try
                        {
                            // Only a personal account above zero is recorded, so the default "0"
                            // and any non-numeric value are left out. Dots are removed for the
                            // test, so "1.0001" counts as 10001. A personal account that appears
                            // in several subgroups keeps the collective account from the first
                            // one.
                            if (System.Convert.ToInt64(personenkonto.Replace(".", string.Empty)) > 0)
                            {
                                if (!Dict_Verdichtung.ContainsKey(personenkonto))
                                    Dict_Verdichtung.Add(personenkonto, verdichtungskonto);

                                // The same collective account may serve many personal accounts, so
                                // it is added to the skip list only once.
                                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(verdichtungskonto))
                                    kontenrahmen_Alt.dictSkipkonten.Add(verdichtungskonto, 0);
                            }
                        }
                        catch (System.Exception)
                        {
                            Debugger.Break();
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }

            listZeilen.Clear();
        }

        /// <summary>
        /// Reads the chart of accounts rows and builds one Sachkonto per row from the columns
        /// Ktonr, Text and IFktBeschr, splitting dotted numbers into a main account and an
        /// Unterkonto. It records tax-related accounts by their function description and finally
        /// deduplicates and sorts the lists. Dict_Kontenart and Dict_Steuerkonten start empty on
        /// each call; the EU dictionaries are only added to in this method.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dict_Kontenart.Clear();
            Dict_Steuerkonten = new Dictionary<string, bool>();

            // Rows come back from Faktoren.PrepareData as arrays of fields split on ";", read with
            // the shared encoding.
            List<string[]> listWerte = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int row = 0;

            foreach (string[] items in listWerte)
            {
                // The counter is 1-based and counts every row, including skipped ones, so the
                // number passed to ErrorResult matches the row's position in the file.
                row++;

                Sachkonto sk = new Sachkonto();
                Unterkonto uk = new Unterkonto();
                int spaltenSachkonten = 0;
                bool sonderkonto = false;

                // Sachkonten lesen
                try
                {
                    sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    sk.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without a "Ktonr" column in the index, every row is skipped and only the
                    // final sorting runs.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Ktonr", out spaltenSachkonten))
                    {
                        // Quotes are removed, and a value that parses as a number is rewritten
                        // from its parsed form, which drops leading zeros: "0010" becomes "10".
                        sk.AltKonto = items[spaltenSachkonten].Replace("\"", "");

                        if (double.TryParse(sk.AltKonto, out double result))
                            sk.AltKonto = result.ToString();

                        // The old number is converted for the target chart of accounts. AltKonto
                        // keeps the unconverted value, and the tax dictionaries below use that as
                        // their key.
                        sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto, faktoren.KrWechselAktiv);

                        // If the converted number is not numeric, the row is stored in the notice
                        // list as rejected when no chart change is active. When a chart change is
                        // active, the row is dropped without any notice.
                        if (!double.TryParse(sk.KONTO, out double val))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
                                continue;
                            }

                            if (faktoren.KrWechselAktiv)
                                continue;
                        }

                        // 01.04.2023
                        if (sk.KONTO == "9251")
                        {
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // 01.04.2023
                        if (sk.KONTO == "9252")
                        {
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // 01.04.2023
                        if (sk.KONTO == "9256")
                        {
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // 01.04.2023
                        if (sk.KONTO == "9257")
                        {
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // The flag is set for the same four numbers as above, so the type "0"
                        // assigned to them survives the function description step below.
                        sonderkonto = sk.KONTO == "9251" || sk.KONTO == "9252" || sk.KONTO == "9256" || sk.KONTO == "9257";
                    }
                    else
                    {
                        continue;
                    }

                    // Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Text", out spaltenSachkonten))
                    {
                        // The short and the long designation receive the same text.
                        sk.KURZBEZ = items[spaltenSachkonten].Replace("\"", "");
                        sk.BEZEICHNUNG = items[spaltenSachkonten].Replace("\"", "");
                    }

                    // A dotted number such as "1200.01" becomes main account "1200" and
                    // sub-account "01". Only the first two parts are used, and the main account's
                    // designations are then cleared.
                    var kontoSplit = sk.KONTO.Split('.');

                    if (kontoSplit.Length > 1)
                    {
                        sk.KONTO = kontoSplit[0];

                        // The client number must convert to a long. If it cannot, the conversion
                        // throws, and the row goes to the error handling at the end of the loop.
                        uk.UnterkontoSachkontoErmitteln(System.Convert.ToInt64(faktoren.Mandant_Nummer_Neu), (object)faktoren.Wj_Beginn, (object)kontoSplit[1], sk.BEZEICHNUNG, (object)kontoSplit[0]);
                        
                        sk.KURZBEZ = "";
                        sk.BEZEICHNUNG = "";
                    }

                    // Only purely numeric account numbers go on to Sachkonto_Nummern_Erweitern.
                    // Others keep their converted text.
                    if (double.TryParse(sk.KONTO, out double Konto))
                        sk.Sachkonto_Nummern_Erweitern(sk, faktoren);

                    // Kontenart - Elementfunktion
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("IFktBeschr", out spaltenSachkonten))
                    {
                        // The raw function description replaces the account type. Only the four
                        // mapped descriptions become numeric codes, so for any other value the
                        // stored account type stays as text; an earlier "0" set for 9251 to
                        // 9257 is kept.
                        if (!sonderkonto)
                            sk.KONTENART = items[spaltenSachkonten].Replace("\"", "");

                        // 31.03.2023
                        if (sk.KONTENART.ToLower() == "sachkonto kreditor")
                        {
                            // The lowercase comparisons must match the whole text. The two
                            // collective account descriptions map to type "0", the two capital or
                            // result descriptions map to "10", and all four set SATZART to "KA".
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // 24.10.2023
                        else if (sk.KONTENART.ToLower() == "sachkonto debitor")
                        {
                            sk.KONTENART = "0";
                            sk.SATZART = "KA";
                        }

                        // 24.10.2023
                        else if (sk.KONTENART.ToLower() == "kapital/ergebv-kto")
                        {
                            sk.KONTENART = "10";
                            sk.SATZART = "KA";
                        }

                        // 24.10.2023
                        else if (sk.KONTENART.ToLower() == "kke/ergebnisverwendung - mit/ohne zuordnung gesellschafter")
                        {
                            sk.KONTENART = "10";
                            sk.SATZART = "KA";
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        if (sk.KONTENART.ToLower().Equals("umsatzsteuer fällig"))
                        {
                            // This chain tests the same field again after the mapping above.
                            // Descriptions already turned into "0" or "10" never match here. Any
                            // match records the unconverted AltKonto as a tax account, and a
                            // repeated number is recorded only once.
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer faellig"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer nicht fällig"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer nicht faellig"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer eu-erwerb"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                            {
                                // EU acquisition accounts are recorded in both dictionaries. The
                                // duplicate check looks only at Dict_Steuerkonten, so a number
                                // seen before adds nothing to the EU dictionary either.
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                                Dict_Steuerkonten_EU.Add(sk.AltKonto, true);
                            }
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer aus eu-land lief."))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                            {
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                                Dict_Steuerkonten_EU_Lieferung.Add(sk.AltKonto, true);
                            }
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer innergem. erwerb § 1a ustg"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer innergem. erwerb § 1a ustg ohne vorsteuerabzug, steuersatzunabhängig"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                            {
                                // This acquisition description is also recorded in the EU delivery
                                // dictionary, alongside the description "umsatzsteuer aus eu-land
                                // lief.".
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                                Dict_Steuerkonten_EU_Lieferung.Add(sk.AltKonto, true);
                            }
                        }

                        // 12.12.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("steuerpflichtiger innergem. erwerb § 1a ustg (ohne vorsteuerabzug)"))
                        {
                            // This checks Dict_Steuerkonten and Dict_Sachkonten_EU and writes to
                            // Dict_Sachkonten_EU, so tax accounts and account numbers already
                            // listed there are not added again.
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto) && !Dict_Sachkonten_EU.ContainsKey(sk.AltKonto))
                                Dict_Sachkonten_EU.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer nach § 13b ustg"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("umsatzsteuer par.13b"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("abziehbare vorsteuer"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("aufzuteilende vorsteuer"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("vorsteuer in folgeperiode/ -jahr abziehbar"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("abziehbare vorsteuer eu-erwerb"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                            {
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                                Dict_Steuerkonten_EU.Add(sk.AltKonto, true);
                            }
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("abziehbare vorsteuer innergem. erwerb § 1a ustg"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("abziehbare vorsteuer § 13b ustg"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 28.11.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("abziehbare vorsteuer par.13b"))
                        {
                            if (!Dict_Steuerkonten.ContainsKey(sk.AltKonto))
                                Dict_Steuerkonten.Add(sk.AltKonto, true);
                        }

                        // 12.12.2023 -Steuerprüfung 2023 - Automatische Steuerkontenermittlung
                        else if (sk.KONTENART.ToLower().Equals("stpfl. innergem. erwerb m.vst"))
                        {
                            // Unlike the description without input tax above, this one is checked
                            // only against Dict_Sachkonten_EU. An account already listed as a tax
                            // account can still be added here.
                            if (!Dict_Sachkonten_EU.ContainsKey(sk.AltKonto))
                                Dict_Sachkonten_EU.Add(sk.AltKonto, true);
                        }
                    }

                    // Every row that gets this far is kept, including rows whose type is still the
                    // raw description text or is unset because the IFktBeschr column is missing.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);

                    // The first type per converted main account wins. For "1200.01" followed by
                    // "1200.02", only the first row's type is stored under "1200".
                    if (!Dict_Kontenart.ContainsKey(sk.KONTO))
                        Dict_Kontenart.Add(sk.KONTO, sk.KONTENART);

                    // The Unterkonto is created fresh for each row, so only a row whose
                    // sub-account step set SATZARTUKTO to "UK" adds an entry.
                    if (uk.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                }
                catch (System.Exception ex)
                {
                    // When ErrorResult returns "OK", the import continues with the next row. Any
                    // other result ends the method at once and skips the deduplication and sorting
                    // below, so the accounts added so far stay in reading order.
                    string ergebnis = sk.ErrorResult(ex, row).ToString();

                    if (ergebnis == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            listWerte.Clear();

            // Distinct relies on Sachkonto's equality, which is reference equality unless the type
            // overrides Equals. It works on the whole list, including entries added before this
            // call.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            // Sorting is numeric, so 900 comes before 1200, which a text sort would reverse.
            // Converting KONTO to a long happens outside the per-row try, so a value that cannot
            // convert ends the method with an exception.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => System.Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are sorted by main account and then numerically by sub-account number,
            // so 1200/2 comes before 1200/10.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => System.Convert.ToInt64(k.KONTO)).ThenBy(u => System.Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }
    }
}
