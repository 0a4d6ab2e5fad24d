/*
 * Finds the index XML files of an import folder and reads the client name, location, comment, the
 * list of exported table files and the fiscal-year range from the first one found. For each source
 * program it also checks that the export really comes from that program. SucheUndFinde is the
 * entry point: it fills ListeMandantenIndex, then calls DataSupplierErmitteln, DateiNamenErmitteln
 * and MandantenInformationenXML in that order, because the last one reads the ListDataSupplier and
 * DateiNamen lists the first two fill. Results are left in the public Xml* properties, and
 * XmlAbbruchIndex ends as 0, 1, 2 or 3. For some programs AufteilungWirtschaftsJahre then records
 * year folders in ListNeuesVerzeichnis, either existing ones or new ones it creates and fills
 * after asking the user.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic;

namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Klasse zur Bearbeitung der Index.XML-Datei von OX
    /// </summary>
    /// 
    public class IndexXmlFile
    {
        /// <summary>
        /// Client name, taken from the first DataSupplier name by MandantenInformationenXML; some
        /// cases later strip a number out of it or read the number from it.
        /// </summary>
        public string XmlMandantName { get; set; }
        public string XmlOrt { get; set; }
        public string XmlComment { get; set; }
        /// <summary>
        /// Start and end of the fiscal year are kept as separate text parts such as "01", "12" and
        /// "2021". The cases that fill them join them with dots into XmlWirtschaftsjahrBeginn and
        /// XmlWirtschaftsjahrEnde.
        /// </summary>
        public string XmlWjBeginnTag { get; set; }
        public string XmlWjBeginnMonat { get; set; }
        public string XmlWjBeginnJahr { get; set; }
        public string XmlWjEndeTag { get; set; }
        public string XmlWjEndeMonat { get; set; }
        public string XmlWjEndeJahr { get; set; }
        /// <summary>
        /// Start and end as text. They are "dd.MM.yyyy" when assembled from parts here, but copied
        /// unchanged from the index file or comment in the branches that take the text as it is.
        /// </summary>
        public string XmlWirtschaftsjahrBeginn { get; set; }
        public string XmlWirtschaftsjahrEnde { get; set; }
        /// <summary>
        /// Start and end joined by a hyphen, e.g. "01.01.2021-31.12.2021". It starts as an empty
        /// string, so a run where no case sets a period leaves "" rather than null.
        /// </summary>
        public string XmlWirtschaftsjahrKomplett { get; set; } = string.Empty;
        /// <summary>
        /// Client number. It is set only where a case can read one from the client name or a file
        /// name, and it is not reset by SucheUndFinde, so otherwise it keeps its previous value.
        /// </summary>
        public string XmlMandantenNummer { get; set; }
        /// <summary>
        /// Status of the last search. SucheUndFinde resets it to 0. It becomes 1 when no index file
        /// or no marker is found, or when the analysis of a found index file throws. It becomes 2
        /// after years were split into new folders, and 3 when existing folders were recorded in
        /// ListNeuesVerzeichnis.
        /// </summary>
        public int XmlAbbruchIndex { get; set; }
        /// <summary>
        /// Liste aller index-Dateien (Mandanten)
        /// </summary>
        public List<System.IO.FileInfo> ListeMandantenIndex = new List<System.IO.FileInfo>();
        /// <summary>
        /// Liste aller Verzeichnisse (wird im Falle der Aufteilung von Wirtschaftjahren von der Modul-Prozedur Management_Mandantenreihenfolge_Herstellen benötigt)
        /// </summary>
        public List<string> ListNeuesVerzeichnis = new List<string>();
        /// <summary>
        /// Temporäre Liste der XML-Dateien 
        /// </summary>
        List<string> ListDataSupplier = new List<string>();
        /// <summary>
        /// Temporäre Liste für enthaltene Dateinamen (FIRMA.TXT, KONTO.TXT usw.)
        /// </summary>
        List<string> DateiNamen = new List<string>();
        /// <summary>
        /// Suche der INDEX.XML-Datei(en) - diese enthalten Informationen für Mandanten, Wirtschaftsjahre usw.
        /// </summary>
        /// <param name="PathImport"></param>
        /// <param name="SoftwareKonvertiert"></param>
        /// /// <remarks>Das Bearbeiten von in XML-Dateien enthaltenen Daten scheint in VB6 nur umständlich möglich zu sein.<br/>
        /// So kann es sein, das man mithilfe von XML-Zeichen (z.B. &amp;) Trennzeichen ausschließt - als Wiedererkennung besser somit Substring, etc. nutzen.
        /// </remarks>
        public void SucheUndFinde(string PathImport, string SoftwareKonvertiert)
        {
            // Reset first so a status left over from an earlier call on the same instance does not
            // carry into this search.
            XmlAbbruchIndex = 0;

            System.IO.FileInfo file;
            // Default file name to look for; the switch below may stop the search or put in
            // another name.
            string search = "index.xml";

            switch (SoftwareKonvertiert ?? "")
            {
                // For this program the method ends here, before any list is cleared, so the lists
                // and all properties other than the status keep what an earlier call left in them.
                case "BRZ-Bau":
                    return;
                case "Stotax":
                    // One program writes its index under a different file name, so only that name
                    // is searched for.
                    search = "stotax_index.xml".ToLower();
                    break;
                default:
                    search = "index.xml";
                    break;
            }

            // ListeMandantenIndex, DateiNamen and ListDataSupplier are cleared per call, so a
            // second call on the same instance starts from empty lists.
            this.ListeMandantenIndex.Clear();
            this.DateiNamen.Clear();
            this.ListDataSupplier.Clear();
            // All subdirectories are searched, so an export spread over several client or year
            // folders yields one entry per index file. The order of the hits decides which file is
            // analysed below, because only element 0 is read.
            foreach (string item in System.IO.Directory.GetFiles(PathImport, search.ToLower(), SearchOption.AllDirectories))
            {
                file = new System.IO.FileInfo(item);
                // For this program every hit is kept, including paths that contain the exclusion
                // markers tested in the next branch.
                if (SoftwareKonvertiert == "Sage100")
                {
                    this.ListeMandantenIndex.Add(file);
                }
                else if (!(file.ToString().Contains("DLS") | file.ToString().Contains("AFA") | file.ToString().Contains("ANLAG") | (SoftwareKonvertiert == "Sage - New Classic" & file.ToString().Contains("Disk0001"))))
                {
                    // Reached for paths that contain none of "DLS", "AFA" and "ANLAG" and, for one
                    // program, no "Disk0001". The file is added in either branch. The single |
                    // operators evaluate every Contains test instead of stopping at the first
                    // match.
                    if (SoftwareKonvertiert == "eGECKO" | SoftwareKonvertiert == "pds")
                    {
                        this.ListeMandantenIndex.Add(file);
                    }
                    else
                    {
                        this.ListeMandantenIndex.Add(file);
                    }
                }
            }

            // No index file found. Three programs carry on without one, one program falls back to
            // treating every .XML file as an index, and every other program gets status 1 and
            // returns before anything is read.
            if (ListeMandantenIndex.Count == 0)
            {
                if (SoftwareKonvertiert == "SAP R/3" | SoftwareKonvertiert == "Mesonic" | SoftwareKonvertiert == "Varial")
                {
                    XmlAbbruchIndex = 0;
                }
                else if (SoftwareKonvertiert == "DB-Fibu")
                {
                    // Fallback for one program: any .XML file below the import folder counts, so
                    // ListeMandantenIndex[0] is whichever XML file the search returns first.
                    foreach (string item in System.IO.Directory.GetFiles(PathImport, "*.XML", SearchOption.AllDirectories))
                    {
                        file = new System.IO.FileInfo(item);
                        this.ListeMandantenIndex.Add(file);
                    }
                }
                else
                {
                    XmlAbbruchIndex = 1;
                    return;
                }
            }

            // With an empty list, which can happen only for the programs let through above, the
            // index access below throws ArgumentOutOfRangeException and control moves to the
            // catch.
            try
            {
                // Only the first index file is analysed; the remaining entries matter only to the
                // cases that count them or derive folders from them.
                string analysedatei = ListeMandantenIndex[0].ToString();
                // The order matters. DataSupplierErmitteln fills ListDataSupplier and
                // DateiNamenErmitteln fills DateiNamen, and MandantenInformationenXML reads both.
                // An exception in any of the three skips the rest and goes to the catch.
                DataSupplierErmitteln(analysedatei, PathImport, SoftwareKonvertiert);
                DateiNamenErmitteln(analysedatei, PathImport, SoftwareKonvertiert);
                MandantenInformationenXML(analysedatei, PathImport, SoftwareKonvertiert);
            }
            catch (Exception ex)
            {
                // For every other program the export is rejected when an index file was found
                // but could not be analysed. SAP R/3 and Mesonic without an index file stay
                // accepted, as allowed above.
                if (SoftwareKonvertiert == "Varial")
                {
                    // If the failure came from an empty index list, ListDataSupplier is still
                    // empty, so name, location and comment become empty strings. DateiNamen is
                    // filled with the full paths of all files below the import folder instead of
                    // URL entries, and the marker check then runs on these paths. An exception
                    // thrown by this call is not caught in this method.
                    string analysedatei = "";
                    DateiNamen = Directory.EnumerateFiles(PathImport, "*.*", SearchOption.AllDirectories).ToList();
                    MandantenInformationenXML(analysedatei, PathImport, SoftwareKonvertiert);
                }
                else if (ListeMandantenIndex.Count > 0)
                {
                    XmlAbbruchIndex = 1;
                }
            }


        }

        /// <summary>
        /// Aus der Index.XML-Datei wird das Element "DataSupplier" extrahiert. Das geschieht unabhängig von der eigentlichen Software, weil in diesem Element die Mandanteninformationen bzw. Kurzinfo über das Wirtschaftsjahr enthalten sind!
        /// </summary>
        /// <param name="Analysedatei"></param>
        /// <param name="PathImport"></param>
        /// <param name="SoftwareKonvertiert"></param>
        private void DataSupplierErmitteln(string Analysedatei, string PathImport, string SoftwareKonvertiert)
        {
            // Reads every DataSupplier element of the index file and turns each into three
            // ListDataSupplier entries: name, location and comment, in that order.
            // MandantenInformationenXML reads entries 0 to 2, so when there are several
            // DataSupplier elements only the first one affects the properties.
            List<string> myList = new List<string>();

            XmlDocument doc = new XmlDocument();

            try
            {
                // A load error is only shown to the user. When nothing could be loaded,
                // DocumentElement is null, so the GetElementsByTagName call below throws a
                // NullReferenceException. It leaves this method and is handled by the catch in
                // SucheUndFinde, which sets status 1.
                doc.Load(Analysedatei);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Fehlerhafte index.xml", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

            XmlNodeList elemList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
            // Removing every "/" turns each closing tag such as "</Name>" into a second "<Name>",
            // so the split below can cut out the text between tag names. Slashes inside the text
            // itself, for example in dates, are removed as well.
            for (int i = 0, loopTo = elemList.Count - 1; i <= loopTo; i++)
                myList.Add(elemList[i].InnerXml.Replace("/", ""));

            // Name & Info werden hier zurechtbereinigt
            for (int i = 0, loopTo1 = myList.Count - 1; i <= loopTo1; i++)
            {
                // Worked example: "<Name>X</Name><Location>Y</Location><Comment>Z</Comment>"
                // becomes "<Name>X<Name><Location>Y<Location><Comment>Z<Comment>", which splits
                // into "", "X", "", "Y", "", "Z", "". Name, location and comment therefore sit at
                // indexes 1, 3 and 5.
                string[] suchstr = new[] { "<Name>", "<Location>", "<Comment>" };

                if (SoftwareKonvertiert == "ecaros")
                {
                    // One program uses a different element for the location, so only the second
                    // tag name changes; indexes 1, 3 and 5 stay the same.
                    suchstr = new[] { "<Name>", "<ResultActionLocation>", "<Comment>" };
                }
                string[] Mandanten;
                // StringSplitOptions.None keeps the empty pieces, and the fixed indexes depend on
                // that; with RemoveEmptyEntries the name would move to index 0.
                Mandanten = myList[i].Split(suchstr, StringSplitOptions.None);

                // Reset for each DataSupplier; the blocks below either overwrite these values or
                // put in placeholder texts.
                string name = "";
                string ort = "";
                string comment = "";

                try
                {
                    // "&amp;" is the XML escape of "&" as it appears in InnerXml. It is replaced
                    // with the word "und" so that "&" does not act as a separator later.
                    name = Mandanten[1].Replace("&amp;", "und").TrimStart();
                    // The program name is lower-cased first, so this matches in any letter case.
                    // Example: "100 - Muster" splits at '-' into "100 " and " Muster", giving
                    // number "100" and name "Muster". With more than one '-' only the second piece
                    // is kept. A name without '-' makes hmd[1] throw; the inner catch swallows it
                    // and the name stays as read.
                    if (SoftwareKonvertiert.ToLower() == "hmd")
                    {
                        try
                        {
                            string MandantenNummer = string.Empty;
                            string MandantenName = string.Empty;
                            string[] hmd;

                            hmd = name.Split('-');
                            MandantenNummer = hmd[0].TrimEnd();
                            MandantenName = hmd[1].TrimStart();
                            XmlMandantenNummer = MandantenNummer;
                            XmlMandantName = MandantenName;
                            name = MandantenName;
                        }
                        catch (Exception ex)
                        {
                            // nichts
                        }

                    }
                }
                catch (Exception ex)
                {
                    // Reached when the split produced fewer than two pieces, i.e. the DataSupplier
                    // had no Name tag. The placeholder keeps the three-entry layout of
                    // ListDataSupplier intact.
                    name = "Name unbekannt";
                }

                try
                {
                    // For this program the location stays empty, because its fourth piece is read
                    // as the comment further down.
                    if (SoftwareKonvertiert == "msu")
                    {
                        ort = "";
                    }
                    else
                    {
                        // After the &amp; replacement, the word "Deutschland" is removed wherever
                        // it appears. TrimStart then drops leading spaces, but a gap left in the
                        // middle or at the end stays.
                        ort = Mandanten[3].Replace("&amp;", "und").Replace("Deutschland", "").TrimStart();
                    }
                }
                catch (Exception ex)
                {
                    // Reached when there are fewer than four pieces, e.g. a DataSupplier with a
                    // name but no location element.
                    ort = "Ort unbekannt";
                }

                try
                {
                    // For this program the fourth piece holds the comment, which matches the empty
                    // location set above.
                    if (SoftwareKonvertiert == "msu")
                    {
                        // Line breaks are stripped and every run of four spaces is removed, which
                        // flattens indented multi-line comments. Six spaces in a row leave two
                        // behind.
                        comment = Mandanten[3].Replace("&amp;", "und").Replace(Environment.NewLine, "").TrimStart();
                        comment = comment.Replace("    ", "");
                    }
                    else
                    {
                        try
                        {
                            // A missing sixth piece is swallowed by this inner catch, so the
                            // comment stays "" and the outer placeholder text is not used on this
                            // path.
                            comment = Mandanten[5].Replace("&amp;", "und").Replace(Environment.NewLine, "").TrimStart();
                            comment = comment.Replace("    ", "");
                        }
                        catch (Exception ex)
                        {
                            // nichts
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Only the branch for the single program above can reach this placeholder,
                    // since the other branch catches its own errors.
                    comment = "Keine weiteren Informationen vorhanden";
                }

                // Three entries are added per DataSupplier, in the order name, location, comment.
                // MandantenInformationenXML reads them by position, so this order must not change.
                ListDataSupplier.Add(name);
                ListDataSupplier.Add(ort);
                ListDataSupplier.Add(comment);
            }

        }

        /// <summary>
        /// Ermittlung der Dateien im Import-Quellverzeichnis auf Basis der Index.xml-Datei und dem Element "Media"
        /// Dabei erfolgt eine syntaktische Zuordnung 1-zu-1 im Media-Element  - URL/Media/Table.URL
        /// </summary>
        /// <param name="Analysedatei"></param>
        /// <param name="PathImport"></param>
        /// <param name="SoftwareKonvertiert"></param>
        private void DateiNamenErmitteln(string Analysedatei, string PathImport, string SoftwareKonvertiert)
        {
            // Collects the text of every URL element of the index file into DateiNamen, the list
            // of exported table files the marker checks search. The file is loaded again rather
            // than reusing the document from DataSupplierErmitteln. A load error here is not
            // caught in this method and ends the analysis in the catch of SucheUndFinde.
            XmlDocument doc = new XmlDocument();
            doc.Load(Analysedatei);

            // GetElementsByTagName returns URL elements at any depth of the document, so every URL
            // element is listed, wherever it sits.
            XmlNodeList elemList = doc.DocumentElement.GetElementsByTagName("URL");
            for (int i = 0, loopTo = elemList.Count - 1; i <= loopTo; i++)
                DateiNamen.Add(elemList[i].InnerXml);

            // Sortierung
            DateiNamen = DateiNamen.OrderBy(q => q).ToList();
        }

        /// <summary>
        /// Ermittlung diverser Angaben auf Basis der Element aus der Datei Index.xml, die an nur einer Stelle innerhalb der XML-Datei vorhanden sind. Dabei erfolgen noch weitere Prüfungen, ob es sich tatsächlich um diese Software/Programm handelt!
        /// </summary>
        /// <param name="Analysedatei"></param>
        /// <param name="PathImport"></param>
        /// <param name="SoftwareKonvertiert"></param>
        private void MandantenInformationenXML(string Analysedatei, string PathImport, string SoftwareKonvertiert)
        {
            // Wird für alle verwendet, die über die Index.xml abgebildet werden
            try
            {
                // Copies the first three ListDataSupplier entries into name, location and comment,
                // then branches on the program name. Many cases only scan DateiNamen for a marker
                // file name and set the status to 0 or 1. Others test a marker text in the comment
                // or name, read the fiscal year from the Validity elements, a file name or the
                // comment, or call AufteilungWirtschaftsJahre. A program name without a case
                // leaves the status as it was. Each read is wrapped so that an empty
                // ListDataSupplier gives empty strings instead of an exception.
                this.XmlMandantName = ListDataSupplier[0];
            }
            catch (Exception ex)
            {
                this.XmlMandantName = "";
            }

            try
            {

                this.XmlOrt = ListDataSupplier[1];
            }
            catch (Exception ex)
            {
                this.XmlOrt = "";
            }

            try
            {
                this.XmlComment = ListDataSupplier[2];
            }
            catch (Exception ex)
            {
                this.XmlComment = "";
            }

            // Case labels must match the program name exactly, including letter case. The ?? ""
            // turns a null name into "", which matches no label.
            switch (SoftwareKonvertiert ?? "")
            {
                case "Adata":
                    {
                        // Marker scan used by many cases below. Each name without the marker sets
                        // status 1, and the first name containing it sets 0 and ends the loop, so
                        // the result is 0 if any entry contains "FIB" and 1 otherwise. With an
                        // empty DateiNamen the loop does not run and the status keeps its earlier
                        // value, normally the 0 set by SucheUndFinde.
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains("FIB"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Addison":
                    {
                        // Accepted only when the comment holds this program's marker text;
                        // otherwise status 1 and an early return leave all date properties
                        // unchanged.
                        if (this.XmlComment.Contains("ADDISON"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        string[] datei;
                        // The fiscal year comes from the second '/'-separated part of the first
                        // sorted file name, read as MMYYMMYY. For "01211221" the start is month 01
                        // of 2021 and the end month 12 of 2021. The start day is fixed at 01, and
                        // the end day is the month length from DateTime.DaysInMonth, here 31,
                        // giving "01.01.2021-31.12.2021". The "20" prefix maps every two-digit
                        // year into 2000 to 2099.
                        datei = this.DateiNamen[0].Split('/');
                        this.XmlWjBeginnTag = "01";
                        this.XmlWjBeginnMonat = datei[1].Substring(0, 2);
                        this.XmlWjBeginnJahr = "20" + datei[1].Substring(2, 2);
                        this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                        this.XmlWjEndeMonat = datei[1].Substring(4, 2);
                        this.XmlWjEndeJahr = "20" + datei[1].Substring(6, 2);
                        // A non-numeric month or year makes Convert.ToInt32 throw, and a month
                        // outside 1 to 12 makes DaysInMonth throw; either ends in status 1 through
                        // the catch in SucheUndFinde.
                        int TageImMonat = DateTime.DaysInMonth(Convert.ToInt32(this.XmlWjEndeJahr), Convert.ToInt32(this.XmlWjEndeMonat));
                        this.XmlWjEndeTag = TageImMonat.ToString();
                        this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                        this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        break;
                    }

                case "Agenda":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Same marker scan. On the first hit, if there is more than one index
                            // file, AufteilungWirtschaftsJahre adds each index file's folder to
                            // ListNeuesVerzeichnis and sets status 3.
                            if (DateiNamen[i].Contains("AGC_MAN"))
                            {
                                XmlAbbruchIndex = 0;
                                if (ListeMandantenIndex.Count > 1)
                                {
                                    AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);
                                }

                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Agrostar":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan; status 1 returns below before the index file is read
                            // again.
                            if (DateiNamen[i].Contains("sachkto.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        // Period reading, repeated with small changes in several cases below. The
                        // index file is loaded again and every Table below a Media element is
                        // selected. For each DateiNamen entry the Table whose URL text equals it
                        // is found, and the first child of its Validity element that has both From
                        // and To becomes one Zeitraum; children missing either are skipped by the
                        // continue. A Table without Validity makes node1 null, and the inner catch
                        // skips it. A Table without URL throws in the comparison, and the outer
                        // catch ends the whole search with the periods collected so far.
                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {
                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    // The URL text must equal the DateiNamen entry exactly, letter
                                    // case included.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        // Only the first collected period is used, i.e. that of the first sorted
                        // file name with a complete Validity entry. If none was collected,
                        // ZeitraumDateien[0] throws and SucheUndFinde sets status 1, although the
                        // marker scan had set 0.
                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        // With the de-DE culture, '/' in these patterns stands for the culture's
                        // date separator '.', so "dd/MM/yyyy" accepts "01.01.2021". Such a start
                        // is kept exactly as written. Only the start is tested; the end is copied
                        // without a check.
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        if (DateTime.TryParseExact(zeitr[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime myresult))
                        {
                            XmlWirtschaftsjahrBeginn = zeitr[0];
                            XmlWirtschaftsjahrEnde = zeitr[1];
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        else
                        {
                            // Fallback for compact values. "20210101" is read as yyyyMMdd, giving
                            // day "01", month "01", year "2021" and "01.01.2021"; an end of
                            // "20211231" gives "31.12.2021". A value shorter than eight characters
                            // makes Substring throw, which ends in status 1.
                            this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                            this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                            this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                            this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                            this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                            this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                            this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                            this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                            this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        break;
                    }

                case "AS400-Beos":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "IDEA"; no period is read in this case, so the date
                            // properties keep their earlier values.
                            if (DateiNamen[i].Contains("IDEA"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "AS400-Schilling":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "BUBEW"; as in the case above, only the status is
                            // set.
                            if (DateiNamen[i].Contains("BUBEW"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }

                case "BAB":
                    {
                        // Tests the comment rather than file names. The test is case-sensitive, so
                        // "(fibu" would not match. No return is needed because nothing follows in
                        // this case.
                        if (this.XmlComment.Contains("(Fibu"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                        }

                        break;
                    }
                case "BMD":
                    {
                        int i;
                        for (i = 0; i <= DateiNamen.Count - 1; i++)
                        {
                            // The marker is a complete file name, and string.Contains compares
                            // ordinally and case-sensitively, so a name that differs only in
                            // letter case is not found.
                            if (DateiNamen[i].Contains("Steuercode-UStVAKz-Zuordnung.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "BüroWare":
                    {
                        int i;
                        for (i = 0; i <= DateiNamen.Count - 1; i++)
                        {
                            // Same scan with another complete file name as marker.
                            if (DateiNamen[i].Contains("UST-Matrix.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Buhl":
                case "ERP Büro Plus":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Two program names share this case: a marker scan, then the same
                            // period reading and date handling as in the case that scans for
                            // "sachkto.csv".
                            if (DateiNamen[i].Contains("BuchungenFiBuHis.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {
                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        if (DateTime.TryParseExact(zeitr[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime myresult))
                        {
                            XmlWirtschaftsjahrBeginn = zeitr[0];
                            XmlWirtschaftsjahrEnde = zeitr[1];
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        else
                        {
                            this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                            this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                            this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                            this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                            this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                            this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                            this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                            this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                            this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        break;
                    }
                case "CAO":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Lower-case marker file name, matched case-sensitively; only the
                            // status is set.
                            if (DateiNamen[i].Contains("vk-rechnungen.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Torderel":
                    {
                        // For Torderel the marker is in the DataSupplier name, not in the comment.
                        if (this.XmlMandantName.Contains("TORDEREL"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        // The folder list is built only when there are several index files; a
                        // single file leaves ListNeuesVerzeichnis unchanged and the status at 0.
                        if (ListeMandantenIndex.Count > 1)
                        {
                            AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);
                        }

                        break;
                    }
                case "DB-Fibu":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // This program can arrive here with any .XML file as its index through
                            // the fallback in SucheUndFinde; the scan for "BUCHBELG" then decides
                            // whether the export is accepted.
                            if (DateiNamen[i].Contains("BUCHBELG"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        // Same period reading and date handling as in the case that scans for
                        // "sachkto.csv".
                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        if (DateTime.TryParseExact(zeitr[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime myresult))
                        {
                            XmlWirtschaftsjahrBeginn = zeitr[0];
                            XmlWirtschaftsjahrEnde = zeitr[1];
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        else
                        {
                            this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                            this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                            this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                            this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                            this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                            this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                            this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                            this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                            this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        break;
                    }
                case "Diamant":
                    {
                        // The comment is lower-cased before the test, so the marker phrase matches
                        // in any letter case.
                        if (this.XmlComment.ToLower().Contains("daten des wirtschaftjahres"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                        }

                        break;
                    }
                case "ecaros":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // The marker contains a space, so it must appear in the URL text
                            // exactly as written, spacing included.
                            if (DateiNamen[i].Contains("Monatsverkehrszahlen Sachkonten"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "pds":
                case "eGECKO":
                    {
                        // Two program names share this case. It does not scan DateiNamen for a
                        // marker. Instead it takes the first index file whose full path,
                        // lower-cased, contains "index", reads it again and returns after that one
                        // file, whatever the outcome.
                        for (int i = 0, loopTo = ListeMandantenIndex.Count - 1; i <= loopTo; i++)
                        {
                            if (ListeMandantenIndex[i].FullName.ToLower().Contains("index"))
                            {
                                // Analysedatei is replaced by the index file chosen here; it
                                // differs from the file the other methods read only when earlier
                                // list entries lack "index" in their path.
                                Analysedatei = ListeMandantenIndex[i].FullName;

                                Zeitraum Zeitraum = new Zeitraum();
                                var Zeitraeume = new List<Zeitraum>();

                                XmlDocument docZeitraum = new XmlDocument();

                                docZeitraum.Load(Analysedatei);
                                XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                                XmlNode node1;


                                try
                                {

                                    // Here the URL of each Table is not compared. The first
                                    // complete Validity child of every Table is collected, once
                                    // per DateiNamen entry, so the list holds repeats. Only the
                                    // first entry is used, so the result is the period of the
                                    // first Table in document order that has one.
                                    for (int j = 0, loopTo1 = DateiNamen.Count - 1; j <= loopTo1; j++)
                                    {

                                        foreach (XmlNode node in elemList2)
                                        {
                                            node1 = node.SelectSingleNode("Validity");
                                            try
                                            {
                                                foreach (XmlNode item in node1.ChildNodes)
                                                {
                                                    Zeitraum = new Zeitraum();
                                                    try
                                                    {
                                                        Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                        Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        continue;
                                                    }

                                                    Zeitraeume.Add(Zeitraum);
                                                    break;
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // nothing
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // nothing
                                }


                                var ZeitraumDateien = new List<string>();

                                // No period at all gives status 1 instead of an exception. This
                                // includes the case where DateiNamen is empty and the outer loop
                                // never runs.
                                if (Zeitraeume.Count > 0)
                                {
                                    XmlAbbruchIndex = 0;

                                    foreach (Zeitraum z in Zeitraeume)
                                    {
                                        ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                                        break;
                                    }

                                    string[] zeitr = ZeitraumDateien[0].Split(';');
                                    // The parsed value is not kept. The call only checks the
                                    // start: text that is not a date in the current culture throws
                                    // FormatException, which ends in status 1 through the catch in
                                    // SucheUndFinde. Start and end are then stored as written.
                                    DateTime.Parse(zeitr[0]);
                                    XmlWirtschaftsjahrBeginn = zeitr[0];
                                    XmlWirtschaftsjahrEnde = zeitr[1];
                                    XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                                }

                                else
                                {
                                    XmlAbbruchIndex = 1;
                                }

                                // Returns after the first matching index file. If no path contains
                                // "index", the loop ends and the break below leaves the status
                                // unchanged.
                                return;
                            }
                        }

                        break;
                    }
                case "Eurodata":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "journal2". On the first hit, more than one index
                            // file makes AufteilungWirtschaftsJahre record the index folders with
                            // status 3, as in the case that looks for "AGC_MAN".
                            if (DateiNamen[i].Contains("journal2"))
                            {
                                XmlAbbruchIndex = 0;
                                if (ListeMandantenIndex.Count > 1)
                                {
                                    AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);
                                }

                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Exact Online":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "Classifications", followed by the period reading
                            // described for the case that scans for "sachkto.csv".
                            if (DateiNamen[i].Contains("Classifications"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        // The first collected period is copied without any date check and the
                        // method returns at once. With no period the loop body never runs, so the
                        // dates keep their earlier values and the status stays 0.
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            XmlWirtschaftsjahrBeginn = z.Anfang;
                            XmlWirtschaftsjahrEnde = z.Ende;
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                            return;
                        }

                        break;
                    }
                case "Gdi":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {

                            // The marker "SteuerKZ" must match with exactly this capitalisation.
                            if (DateiNamen[i].Contains("SteuerKZ"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "GSD":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "Sachkontenstamm"; only the status is set.
                            if (DateiNamen[i].Contains("Sachkontenstamm"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }

                        }

                        break;
                    }
                case "Hannibal":
                    {
                        // Comment marker test; on failure the method returns before the index file
                        // is read again.
                        if (this.XmlComment.Contains("HANNIBAL"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");


                        // In this case a Table without Validity throws inside the foreach. With no
                        // per-Table catch, the single outer catch ends the whole search and keeps
                        // only the periods collected so far.
                        try
                        {

                            for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        foreach (XmlNode item in node.SelectSingleNode("Validity").ChildNodes)
                                        {
                                            Zeitraum = new Zeitraum();
                                            Zeitraum.Datei = DateiNamen[i];
                                            try
                                            {
                                                Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception ex)
                                            {
                                                continue;
                                            }

                                            Zeitraeume.Add(Zeitraum);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        // Uses the first period whose file name contains an upper-case "B". If
                        // none matches, ZeitraumDateien stays empty and the index access below
                        // throws, giving status 1 in SucheUndFinde.
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            if (z.Datei.Contains("B"))
                            {
                                ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                                break;
                            }
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        XmlWirtschaftsjahrBeginn = zeitr[0];
                        XmlWirtschaftsjahrEnde = zeitr[1];
                        XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;

                        // The client number is the first five characters of the client name, e.g.
                        // "10001 Muster" gives "10001". A name shorter than five characters makes
                        // Substring throw after the dates are already set, and the catch in
                        // SucheUndFinde then sets status 1.
                        XmlMandantenNummer = XmlMandantName.Substring(0, 5);

                        break;
                    }
                case "IN-Form":
                    {
                        // Here the period reading runs inside the marker loop on the first hit,
                        // and the break at its end stops the scan.
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains("Monatsverkehrszahlen.txt"))
                            {
                                XmlAbbruchIndex = 0;

                                Zeitraum Zeitraum = new Zeitraum();
                                var Zeiträume = new List<Zeitraum>();

                                XmlDocument docZeitraum = new XmlDocument();

                                docZeitraum.Load(Analysedatei);
                                XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");


                                try
                                {

                                    for (int j = 0, loopTo1 = DateiNamen.Count - 1; j <= loopTo1; j++)
                                    {

                                        foreach (XmlNode node in elemList2)
                                        {

                                            if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[j] ?? ""))
                                            {
                                                foreach (XmlNode item in node.SelectSingleNode("Validity").ChildNodes)
                                                {
                                                    Zeitraum = new Zeitraum();
                                                    Zeitraum.Datei = DateiNamen[j];
                                                    try
                                                    {
                                                        Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                        Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        continue;
                                                    }

                                                    Zeiträume.Add(Zeitraum);
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // nothing
                                }


                                var ZeitraumDateien = new List<string>();
                                foreach (Zeitraum z in Zeiträume)
                                {
                                    // Takes the first period whose file name contains an
                                    // upper-case "K"; the file that matched the marker need not be
                                    // the one chosen. The text is kept as written.
                                    if (z.Datei.Contains("K"))
                                    {
                                        ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                                        break;
                                    }
                                }

                                string[] zeitr = ZeitraumDateien[0].Split(';');
                                XmlWirtschaftsjahrBeginn = zeitr[0];
                                XmlWirtschaftsjahrEnde = zeitr[1];
                                XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;

                                // Ends the marker scan after the first hit, so the status stays 0.
                                break;

                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;

                    }
                case "Lexware Buchhalter":
                case "Lexware Premium":
                case "Lexware Professional":
                case "Lexware neue Steuerkanzlei":
                    {
                        // Marker scan for "firma_bp"; four program names share this case.
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains("firma_bp"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        // For these programs the value read as location is treated as the comment,
                        // so it is moved there and the location is cleared; the comment read from
                        // the sixth piece is overwritten.
                        XmlComment = XmlOrt;
                        XmlOrt = "";

                        // Called regardless of how many index files exist;
                        // AufteilungWirtschaftsJahre counts the "firma_bp" files itself and offers
                        // a split only when there is more than one.
                        AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);

                        break;
                    }
                case "Lexware Buero Easy":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // The name is lower-cased before the match. The year is what remains
                            // after removing the marker and ".csv":
                            // "mehrwertsteuerzusammenfassung2021.csv" gives "2021" and the
                            // calendar year "01.01.2021-31.12.2021".
                            if (DateiNamen[i].ToLower().Contains("mehrwertsteuerzusammenfassung"))
                            {
                                XmlAbbruchIndex = 0;
                                string year = DateiNamen[i].ToLower().ToString();
                                year = year.Replace("mehrwertsteuerzusammenfassung", "").Replace(".csv", "");
                                XmlWirtschaftsjahrBeginn = "01.01." + year;
                                XmlWirtschaftsjahrEnde = "31.12." + year;
                                XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                                break;

                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Loco-Soft":
                    {
                        if (this.XmlComment.Contains("Loco-Soft"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        string[] teile;
                        // The comment is split at single spaces, and the words at indexes 1 and 3
                        // are read as MM.YY. Words "01.21" and "12.21" give month 01 of 2021 to
                        // month 12 of 2021. The start day is 01 and the end day is the month
                        // length, giving "01.01.2021-31.12.2021". Fewer words or a word without
                        // '.' throws, ending in status 1 in SucheUndFinde.
                        teile = this.XmlComment.Split(' ');
                        string[] LocoSoftBeginn;
                        LocoSoftBeginn = teile[1].Split('.');
                        this.XmlWjBeginnTag = "01";
                        this.XmlWjBeginnMonat = LocoSoftBeginn[0];
                        this.XmlWjBeginnJahr = "20" + LocoSoftBeginn[1];
                        this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                        string[] LocoSoftEnde;
                        LocoSoftEnde = teile[3].Split('.');
                        this.XmlWjEndeMonat = LocoSoftEnde[0];
                        this.XmlWjEndeJahr = "20" + LocoSoftEnde[1];
                        int TageImMonat = DateTime.DaysInMonth(Convert.ToInt32(this.XmlWjEndeJahr), Convert.ToInt32(this.XmlWjEndeMonat));
                        this.XmlWjEndeTag = TageImMonat.ToString();
                        this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                        this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        break;
                    }
                case "HMD":
                    {
                        // The marker "hmd" is tested on the comment case-sensitively.
                        if (this.XmlComment.Contains("hmd"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        System.IO.FileInfo zrInfo;
                        try
                        {
                            // Takes the first file below the import folder whose name contains
                            // "zeit". Only when that file is named zeitraeume.csv, in any letter
                            // case, is its folder passed on as the import path and the years
                            // recorded. With no such file the [0] access throws. This catch also
                            // absorbs the exception AufteilungWirtschaftsJahre rethrows when the
                            // file cannot be read, so the status stays 0 or the 3 already set
                            // there.
                            zrInfo = new System.IO.FileInfo(Directory.EnumerateFiles(PathImport, "*zeit*".ToLower(), SearchOption.AllDirectories).ToList()[0]);
                            if (zrInfo.Name.ToLower().ToLower() == "zeitraeume.csv")
                            {
                                PathImport = zrInfo.DirectoryName;
                                AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);
                            }
                        }
                        catch (Exception ey)
                        {
                            // nothing
                        }

                        break;
                    }
                case "HSC-FinanzPlus":
                    {
                        if (this.XmlComment.Contains("GoBDGDPdU"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        string[] teile;
                        // The comment is split at single spaces, and the words at indexes 8 and 10
                        // are read as dd.MM.yyyy dates, e.g. "01.01.2021" and "31.12.2021"; their
                        // parts are copied unchanged. A different word layout throws, giving
                        // status 1 in SucheUndFinde.
                        teile = this.XmlComment.Split(' ');
                        string[] HscBeginn;
                        HscBeginn = teile[8].Split('.');
                        this.XmlWjBeginnTag = HscBeginn[0];
                        this.XmlWjBeginnMonat = HscBeginn[1];
                        this.XmlWjBeginnJahr = HscBeginn[2];
                        this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                        string[] HscEnde;
                        HscEnde = teile[10].Split('.');
                        this.XmlWjEndeTag = HscEnde[0];
                        this.XmlWjEndeMonat = HscEnde[1];
                        this.XmlWjEndeJahr = HscEnde[2];
                        this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                        this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        break;
                    }
                case "Netsuite":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Lower-case marker "company", matched case-sensitively.
                            if (DateiNamen[i].Contains("company"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Mesonic":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "Kontoblatt". This case runs only when an index file
                            // was read; without one the exception in SucheUndFinde skips this
                            // method.
                            if (DateiNamen[i].Contains("Kontoblatt"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Microsoft Dynamics":
                case "Navision":
                    {
                        // Two program names share this case. Any file name containing ".txt"
                        // counts as the marker. Then follow the same period reading and date
                        // handling as in the case that scans for "sachkto.csv".
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains(".txt"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        if (DateTime.TryParseExact(zeitr[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime myresult))
                        {
                            XmlWirtschaftsjahrBeginn = zeitr[0];
                            XmlWirtschaftsjahrEnde = zeitr[1];
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        else
                        {
                            this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                            this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                            this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                            this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                            this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                            this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                            this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                            this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                            this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        break;
                    }
                case "MonKey":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "Mandant.txt"; only the status is set.
                            if (DateiNamen[i].Contains("Mandant.txt"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Orgamax":
                case "Wiso Mein Büro-Plus":
                    {
                        // Two program names share this case. Marker "GoBD"; the first period is
                        // then taken as written, as in the case that scans for "Classifications".
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains("GoBD"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            XmlWirtschaftsjahrBeginn = z.Anfang;
                            XmlWirtschaftsjahrEnde = z.Ende;
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                            return;
                        }

                        break;
                    }
                case "Wiso Sparbuch":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "SuSaliste"; only the status is set.
                            if (DateiNamen[i].Contains("SuSaliste"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "msu":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // This program had its location left empty and its comment taken from
                            // the fourth piece in DataSupplierErmitteln; here only the marker file
                            // is checked.
                            if (DateiNamen[i].Contains("Kontenrahmen.txt"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "tse:nit":
                case "DALTETEC Rewe neo®":
                case "cs:Plus":
                    {
                        // Three program names share this case; each name is lower-cased before
                        // looking for "gdpdu".
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].ToLower().Contains("gdpdu"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        // Here every Validity child with From and To is collected, not just the
                        // first per Table. There is no catch around these loops, so a Table
                        // without URL or Validity throws straight out to SucheUndFinde and gives
                        // status 1.
                        for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                        {

                            foreach (XmlNode node in elemList2)
                            {

                                if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                {
                                    foreach (XmlNode item in node.SelectSingleNode("Validity").ChildNodes)
                                    {
                                        Zeitraum = new Zeitraum();
                                        Zeitraum.Datei = DateiNamen[i];
                                        try
                                        {
                                            Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                            Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        Zeitraeume.Add(Zeitraum);
                                    }
                                }
                            }
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            // Takes the first period whose lower-cased file name contains
                            // "buchungsliste.csv" or "saldenliste"; the text is kept as written.
                            if (z.Datei.ToLower().Contains("buchungsliste.csv") || z.Datei.ToLower().Contains("saldenliste"))
                            {
                                ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                                break;
                            }
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        XmlWirtschaftsjahrBeginn = zeitr[0];
                        XmlWirtschaftsjahrEnde = zeitr[1];
                        string[] datei;
                        // The client number is the second '_'-separated part of the first sorted
                        // file name, e.g. "gdpdu_12345_export.csv" gives "12345". A name without
                        // '_' makes datei[1] throw.
                        datei = DateiNamen[0].Split('_');
                        this.XmlMandantenNummer = datei[1];
                        XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;

                        break;
                    }
                case "Powerbird":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "ELFDA"; only the status is set.
                            if (DateiNamen[i].Contains("ELFDA"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Sage50":
                    {
                        // Only the comment is tested; no period or file name is read.
                        if (this.XmlComment.Contains("Sage 50"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        break;
                    }
                case "Sage100":
                    {
                        // The comment is lower-cased first, so the marker text matches in any
                        // letter case.
                        if (this.XmlComment.ToLower().Contains("sage 100"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        //Für Sage100 wird hier keine Aufteilung vorgenommen - es erfolgt eine Aufteilung in modMandantenInformationenXmlAnlegen, da es hier vorgesehen ist, dass auch mandantenübergreifende Wirtschaftsjahre angelegt werden.
                        break;
                    }
                case "Sage200":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Lower-cased marker scan for "debibew", then the same period reading
                            // and date handling as in the case that scans for "sachkto.csv".
                            if (DateiNamen[i].ToLower().Contains("debibew"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        if (DateTime.TryParseExact(zeitr[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime myresult))
                        {
                            XmlWirtschaftsjahrBeginn = zeitr[0];
                            XmlWirtschaftsjahrEnde = zeitr[1];
                            XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        else
                        {
                            this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                            this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                            this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                            this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                            this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                            this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                            this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                            this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                            this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;
                        }

                        break;
                    }
                case "Sage - New Classic":
                case "Sage - Classic Line":
                    {
                        long nr;

                        // Two program names share this case, and an empty comment is accepted too.
                        // The client name is read as "(number) name". "(00123) Muster" splits at
                        // the first space into "(00123)", and removing the brackets gives the
                        // number "00123". The name becomes "Muster" after the number and brackets
                        // are removed and the leading space trimmed.
                        if (XmlComment.Contains("New Classic") || string.IsNullOrEmpty(XmlComment))
                        {
                            XmlAbbruchIndex = 0;
                            string[] strGesamt = XmlMandantName.Split(' ');
                            this.XmlMandantenNummer = strGesamt[0].Replace("(", "").Replace(")", "");
                            this.XmlMandantName = XmlMandantName.Replace(XmlMandantenNummer, "").Replace("(", "").Replace(")", "").TrimStart();
                            try
                            {
                                // Converting to a long drops leading zeros, so "00123" becomes
                                // "123"; text that is not a number keeps its original form.
                                nr = Convert.ToInt64(XmlMandantenNummer);
                                this.XmlMandantenNummer = nr.ToString();
                            }
                            catch (Exception ex)
                            {
                                this.XmlMandantenNummer = this.XmlMandantenNummer;
                            }

                            // Called regardless of how many index files exist;
                            // AufteilungWirtschaftsJahre counts the Buchungsjournal.csv files
                            // itself.
                            AufteilungWirtschaftsJahre(PathImport, SoftwareKonvertiert);

                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                        }
                        break;
                    }
                case "Sage - Office Line":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "KHKAdressen"; only the status is set.
                            if (DateiNamen[i].Contains("KHKAdressen"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "SAP Business One":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // The marker "Kontodetails.tx" is a prefix of ".txt" names, so both
                            // ".tx" and ".txt" endings match.
                            if (DateiNamen[i].Contains("Kontodetails.tx"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }

                case "SAP R/3":
                    {
                        int i;
                        for (i = 0; i <= DateiNamen.Count - 1; i++)
                        {
                            if (DateiNamen[i].Contains("BBACC"))
                            {
                                XmlAbbruchIndex = 0;

                                string[] teile;
                                // The file name is split at '_'. Part 1 is the year, and part 2
                                // with "TXW" removed holds the start and end months at positions 0
                                // and 3. "BBACC_2021_TXW01-12.TXT" gives months 01 and 12 of 2021,
                                // start day 01 and end day 31: "01.01.2021-31.12.2021". Start and
                                // end always get the same year.
                                teile = DateiNamen[i].Split('_');
                                this.XmlWjBeginnTag = "01";
                                this.XmlWjBeginnJahr = teile[1];
                                this.XmlWjBeginnMonat = teile[2].Replace("TXW", "").Substring(0, 2);
                                this.XmlWjEndeMonat = teile[2].Replace("TXW", "").Substring(3, 2);
                                this.XmlWjEndeJahr = this.XmlWjBeginnJahr;
                                int TageImMonat = DateTime.DaysInMonth(Convert.ToInt32(this.XmlWjEndeJahr), Convert.ToInt32(this.XmlWjEndeMonat));
                                this.XmlWjEndeTag = TageImMonat.ToString();
                                this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                                this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                                this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;

                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Scopevisio":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Marker scan for "Sachkontenblaetter.txt"; only the status is set.
                            if (DateiNamen[i].Contains("Sachkontenblaetter.txt"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
                case "Simba":
                    {
                        for (int i = 0, loopTo = this.DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            if (DateiNamen[i].Contains(".ASC"))
                            {
                                XmlAbbruchIndex = 0;

                                string[] teile;
                                // The client number comes from DateiNamen[0], the first sorted
                                // name, not from the ".ASC" file that matched. Its part before the
                                // first '_' is used, e.g. "12345_X.ASC" gives "12345".
                                teile = DateiNamen[0].Split('_');
                                this.XmlMandantenNummer = teile[0];
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        if (XmlAbbruchIndex == 1) return;

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode node1;


                        try
                        {

                            for (int i = 0, loopTo1 = DateiNamen.Count - 1; i <= loopTo1; i++)
                            {

                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        node1 = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            foreach (XmlNode item in node1.ChildNodes)
                                            {
                                                Zeitraum = new Zeitraum();
                                                Zeitraum.Datei = DateiNamen[i];
                                                try
                                                {
                                                    Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                    Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception ex)
                                                {
                                                    continue;
                                                }

                                                Zeitraeume.Add(Zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // nothing
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // nothing
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                            break;
                        }

                        // No date check here: both values are read as yyyyMMdd, so "20210101"
                        // becomes "01.01.2021". Values shorter than eight characters throw, giving
                        // status 1.
                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                        this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                        this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                        this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                        this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                        this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                        this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                        this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                        this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde;

                        break;
                    }
                case "Stotax":
                    {
                        // The marker is tested on the client name, case-sensitively.
                        if (this.XmlMandantName.Contains("Stollfuss"))
                        {
                            XmlAbbruchIndex = 0;
                        }
                        else
                        {
                            XmlAbbruchIndex = 1;
                            return;
                        }

                        Zeitraum Zeitraum = new Zeitraum();
                        var Zeitraeume = new List<Zeitraum>();

                        XmlDocument docZeitraum = new XmlDocument();

                        docZeitraum.Load(Analysedatei);
                        XmlNodeList elemList2 = docZeitraum.DocumentElement.SelectNodes("//Media//Table");


                        // The try sits inside the loop over file names, so a failure while
                        // handling one name skips only that name. Every complete Validity child of
                        // a matching Table is collected.
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            try
                            {
                                foreach (XmlNode node in elemList2)
                                {

                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (DateiNamen[i] ?? ""))
                                    {
                                        foreach (XmlNode item in node.SelectSingleNode("Validity").ChildNodes)
                                        {
                                            Zeitraum = new Zeitraum();
                                            Zeitraum.Datei = DateiNamen[i];
                                            try
                                            {
                                                Zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                Zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception ex)
                                            {
                                                continue;
                                            }

                                            Zeitraeume.Add(Zeitraum);
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // nothing
                            }
                        }


                        var ZeitraumDateien = new List<string>();
                        foreach (Zeitraum z in Zeitraeume)
                        {
                            // Uses the first period from a file whose name contains "STXBUCH.CSV",
                            // reformatted from yyyyMMdd as in the case above; with no such file
                            // the index access throws and SucheUndFinde sets status 1.
                            if (z.Datei.Contains("STXBUCH.CSV"))
                            {
                                ZeitraumDateien.Add(z.Anfang + ";" + z.Ende);
                                break;
                            }
                        }

                        string[] zeitr = ZeitraumDateien[0].Split(';');
                        this.XmlWjBeginnTag = zeitr[0].Substring(6, 2);
                        this.XmlWjBeginnMonat = zeitr[0].Substring(4, 2);
                        this.XmlWjBeginnJahr = zeitr[0].Substring(0, 4);
                        this.XmlWirtschaftsjahrBeginn = this.XmlWjBeginnTag + "." + this.XmlWjBeginnMonat + "." + this.XmlWjBeginnJahr;
                        this.XmlWjEndeTag = zeitr[1].Substring(6, 2);
                        this.XmlWjEndeMonat = zeitr[1].Substring(4, 2);
                        this.XmlWjEndeJahr = zeitr[1].Substring(0, 4);
                        this.XmlWirtschaftsjahrEnde = this.XmlWjEndeTag + "." + this.XmlWjEndeMonat + "." + this.XmlWjEndeJahr;
                        this.XmlWirtschaftsjahrKomplett = XmlWirtschaftsjahrBeginn + "-" + XmlWirtschaftsjahrEnde; // Das Auslesen der Datum bezieht sich auf Buchung Datum, welcher dem Wirtschaftsjahr -> genügt hier zur Visualisierung

                        break;
                    }
                case "Varial":
                    {
                        for (int i = 0, loopTo = DateiNamen.Count - 1; i <= loopTo; i++)
                        {
                            // Either marker is accepted. On the fallback path of SucheUndFinde,
                            // DateiNamen holds full file paths, and these Contains tests match
                            // them as well.
                            if (DateiNamen[i].Contains("FBEXPFIR") || DateiNamen[i].Contains("firma.csv"))
                            {
                                XmlAbbruchIndex = 0;
                                break;
                            }
                            else
                            {
                                XmlAbbruchIndex = 1;
                            }
                        }

                        break;
                    }
            }
        }
        /// <summary>
        /// Aufteilung von Wirtschaftsjahren auwerhalb der XML-Datei (index.xml=; auch innerhalb der Index.xml-Datei nicht möglich. Durch die Aufteilung und anschließender Kernelkonvertierung kann als Hilfsmittel die Modulprozedur 
        /// <c>Management_Mandantenreihenfolge_Herstellen</c> genutzt werden.
        /// </summary>
        private void AufteilungWirtschaftsJahre(string PathImport, string SoftwareKonvertiert)
        {
            // Collects the per-year files of an export and, when there are several, asks whether
            // to split them into one folder per year. For some programs it only records existing
            // folders with status 3: each index file's folder, or the import path once per line of
            // zeitraeume.csv after the first. On confirmation, each year gets a folder named after
            // the year, its files and the shared files are copied in, the folders are listed in
            // ListNeuesVerzeichnis and the status becomes 2. On refusal the status becomes 1.
            FileInfo verzeichnis;

            // spDateiInfoIndex holds one file per year found; fileInfo holds the files to copy for
            // the year being processed.
            List<System.IO.FileInfo> spDateiInfoIndex = new List<System.IO.FileInfo>();
            List<System.IO.FileInfo> fileInfo = new List<FileInfo>();

            spDateiInfoIndex.Clear();

            switch (SoftwareKonvertiert ?? "")
            {
                case "Lexware Buchhalter":
                case "Lexware Premium":
                case "Lexware Professional":
                case "Lexware neue Steuerkanzlei":
                    {
                        // Year files are found with the pattern "firma_bp*.txt" in all subfolders,
                        // each hit standing for one year.
                        foreach (string item in System.IO.Directory.GetFiles(PathImport, "firma_bp*.txt".ToLower(), SearchOption.AllDirectories))
                        {
                            verzeichnis = new System.IO.FileInfo(item);
                            spDateiInfoIndex.Add(verzeichnis);
                        }

                        break;
                    }

                case "Eurodata":
                case "Agenda":
                case "Torderel":
                    {
                        // No year files are collected for these programs, so the split dialog
                        // below is not shown. Folders are appended without clearing earlier
                        // entries.
                        XmlAbbruchIndex = 3;

                        // Verzeichnisse mit den Daten wurden bereits in der Kernelkonvertierung angelegt!
                        for (int i = 0, loopTo = ListeMandantenIndex.Count - 1; i <= loopTo; i++)
                            this.ListNeuesVerzeichnis.Add(ListeMandantenIndex[i].DirectoryName);
                        break;
                    }
                case "HMD":
                    {
                        XmlAbbruchIndex = 3;
                        // Verzeichnisse mit den Daten wurden bereits in der Kernelkonvertierung angelegt!
                        List<string> zeitr = new List<string>();
                        try
                        {
                            // On a read error a message is shown and the exception rethrown;
                            // MandantenInformationenXML catches it, so the analysis carries on
                            // with status 3.
                            zeitr = File.ReadAllLines(System.IO.Path.Combine(PathImport, "zeitraeume.csv"), Encoding.Default).ToList();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Inventarentwicklung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            throw;
                        }

                        // The loop starts at 1, so the first line is not counted: a file with four
                        // lines adds PathImport three times.
                        for (int i = 1, loopTo1 = zeitr.Count - 1; i <= loopTo1; i++)
                        {
                            this.ListNeuesVerzeichnis.Add(PathImport);
                        }

                        break;
                    }

                case "Sage - New Classic":
                case "Sage - Classic Line":
                    {
                        // The VisualBasic file helpers list every .csv below the import folder;
                        // each one whose path contains "Buchungsjournal.csv" counts as one year.
                        foreach (string item in Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(PathImport, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.csv"))
                        {
                            verzeichnis = new System.IO.FileInfo(item);
                            if (verzeichnis.ToString().Contains("Buchungsjournal.csv"))
                            {
                                spDateiInfoIndex.Add(verzeichnis);
                            }
                        }

                        break;
                    }
            }

            // With zero or one year file nothing is split and the status stays as it was.
            if (spDateiInfoIndex.Count > 1)
            {
                string message;
                DialogResult eingabe;
                switch (SoftwareKonvertiert ?? "")
                {
                    case "Sage - Classic Line":
                    case "Sage - New Classic":
                        {
                            // These two programs get an OK/Cancel dialog, all others Yes/No. The
                            // switch below treats OK like Yes and Cancel like No, but only a Yes
                            // answer reverses the folder list and enables the error catch.
                            message = "Es wurden " + spDateiInfoIndex.Count + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?" + Environment.NewLine + Environment.NewLine + "OK = Jahre werden aufgeteilt" + Environment.NewLine + Environment.NewLine + "Abbruch = Abbruch der Konvertierung";
                            eingabe = MessageBox.Show(message, SoftwareKonvertiert, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
                            break;
                        }
                    default:
                        {
                            message = "Es wurden " + spDateiInfoIndex.Count + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?" + Environment.NewLine + Environment.NewLine + "Ja = Jahre werden aufgeteilt" + Environment.NewLine + Environment.NewLine + "Nein = Abbruch der Konvertierung";
                            eingabe = MessageBox.Show(message, SoftwareKonvertiert, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
                            break;
                        }
                }


                switch (eingabe)
                {

                    case DialogResult.OK:
                    case DialogResult.Yes:
                        {
                            try
                            {
                                // Cleared so the list holds one folder per year file, in the order
                                // the files were found.
                                this.ListNeuesVerzeichnis.Clear();
                                string pPath;

                                string konto;
                                string temp;
                                for (int i = 0, loopTo = spDateiInfoIndex.Count - 1; i <= loopTo; i++)
                                {
                                    verzeichnis = new System.IO.FileInfo(spDateiInfoIndex[i].ToString());
                                    pPath = verzeichnis.DirectoryName;
                                    string[] s = pPath.Split('\\');

                                    switch (SoftwareKonvertiert ?? "")
                                    {
                                        case "Sage - Classic Line":
                                        case "Sage - New Classic":
                                            {
                                                // Year text for these two programs: the part before
                                                // the first '_', e.g. "2021_Buchungsjournal.csv"
                                                // gives "2021".
                                                temp = verzeichnis.Name.Split('_')[0];
                                                break;
                                            }

                                        default:
                                            {
                                                // Default year text: the part after the first '_'
                                                // with "bp" and ".txt" removed, e.g.
                                                // "firma_bp2021.txt" gives "2021". A name without
                                                // '_' throws.
                                                temp = verzeichnis.Name.Split('_')[1].Replace("bp", "").Replace(".txt", "");
                                                break;
                                            }
                                    }

                                    switch (SoftwareKonvertiert ?? "")
                                    {
                                        case "Sage - Classic Line":
                                        case "Sage - New Classic":
                                            {
                                                // Built from the first two backslash-separated parts
                                                // of the folder, e.g. "C:\Import\Daten" gives
                                                // "C:\Import\2021". A folder path without a
                                                // backslash makes s[1] throw.
                                                konto = s[0] + "\\" + s[1] + "\\" + temp;
                                                break;
                                            }

                                        default:
                                            {
                                                // Otherwise the year folder is created inside the
                                                // folder of the year file, e.g. "C:\Import" gives
                                                // "C:\Import\2021".
                                                konto = Path.Combine(pPath, temp);
                                                break;
                                            }
                                    }

                                    this.ListNeuesVerzeichnis.Add(konto);
                                    if (!System.IO.Directory.Exists(konto))
                                        System.IO.Directory.CreateDirectory(konto);

                                    // fileInfo is reused for each year, so it is cleared before
                                    // this year's files are collected.
                                    fileInfo.Clear();

                                    foreach (string item in Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(pPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.*"))
                                    {
                                        verzeichnis = new System.IO.FileInfo(item);
                                        // Only top-level files of the year file's folder are
                                        // considered: those whose full path contains the year
                                        // text, plus the index file and the customer, supplier and
                                        // bank-detail CSV files, which go into every year folder.
                                        if (verzeichnis.ToString().Contains(temp) | verzeichnis.ToString().ToLower().Contains("index.xml") | verzeichnis.ToString().ToLower().Contains("kunden.csv") | verzeichnis.ToString().ToLower().Contains("lieferanten.csv") | verzeichnis.ToString().ToLower().Contains("bankverbindungen.csv"))
                                            fileInfo.Add(verzeichnis);
                                    }

                                    for (int z = 0, loopTo1 = fileInfo.Count - 1; z <= loopTo1; z++)
                                    {
                                        verzeichnis = new System.IO.FileInfo(fileInfo[z].ToString());
                                        string dateiname = verzeichnis.Name;
                                        try
                                        {
                                            // Overwrites an existing copy. A failed copy is only
                                            // reported, and the next file is tried.
                                            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(fileInfo[z].ToString(), Path.Combine(konto, dateiname), true);
                                        }
                                        catch (Exception ex)
                                        {
                                            MessageBox.Show(ex.Message);
                                        }
                                    }

                                }

                                // Status 2 is set only when the loop over all years finished
                                // without an exception reaching the outer catch.
                                this.XmlAbbruchIndex = 2;
                                // Only on the Yes/No path is the folder list reversed, so those
                                // folders end up in reverse order of discovery.
                                if (eingabe == DialogResult.Yes)
                                    ListNeuesVerzeichnis.Reverse();
                            }
                            catch (Exception ex) when (eingabe == DialogResult.Yes)
                            {
                                // Reached only when the answer was Yes; after OK the exception is
                                // not caught here and leaves the method. In both cases status 2 is
                                // not set.
                                MessageBox.Show(ex.Message, "Aufteilung Wirtschaftsjahre", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }

                            break;
                        }
                    case DialogResult.No:
                    case DialogResult.Cancel:
                        {
                            // Refusing the split gives status 1 for both dialog styles.
                            XmlAbbruchIndex = 1;
                            break;
                        }

                    default:
                        {
                            // Any other dialog result leaves the status unchanged.
                            break;
                        }
                }
            }
        }


    }
}
