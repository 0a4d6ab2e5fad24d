/*
 * Detects and imports an export made of an index.xml description plus semicolon-separated .txt
 * tables for customers, vendors, ledger accounts and their ledger entries. CanConvert recognises
 * the file set, MandantenstammAusWirtschaftsjahr derives the client record (supplier name, fiscal
 * year, key ledger accounts, person account lengths) from the chosen folder, and DatenEinlesen
 * performs the actual import. DatenfelderErmitteln has to run before any table reader, because
 * each reader finds its columns only through the name-to-position dictionaries it builds on the
 * ThirdPartyProvidersImport object. The readers append to shared lists on that object, and the
 * three master readers also share one balance dictionary, so their call order decides where a
 * duplicate account number ends up. Row failures are routed to ErrorResult dialogs, where OK skips
 * the row and any other answer stops that table.
 */
using System;
using System.Collections.Generic;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using System.IO;
using System.Linq;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Keeps just two instance members, Dict_Verdichtung and encoding; every other result of
    /// detection or import is either returned as a Mandantenstamm list or written into the
    /// ThirdPartyProvidersImport and Faktoren objects handed to its methods. Most of the boolean
    /// properties below are constant getters that tell the host which options to offer for this
    /// provider.
    /// </summary>
    class MicrosoftDynamics365 : IThirdPartyProvider
    {
        /// <summary>
        /// Maps an old person account number to a collective ledger account. Nothing in this class
        /// fills it, so it stays empty unless set elsewhere.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Every text file of the export is read with this encoding. It defaults to UTF-8.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        #region Freischalten Funktionsschaltflächen / Präfix   

        /// <summary>
        /// Processing mode reported to the application for this provider.
        /// </summary>
        public string Aufbereitungsart
        {
            // Returned as a constant, so the reported processing mode does not depend on the
            // loaded data or on any setting of this instance.
            get { return "Verrechnungskonto"; }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Cost-centre handling and tax-key handling are both reported as unavailable for this
        /// export; each getter returns a constant false.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get { return false; }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// The Enabled and Checked pairs are fixed: Buchungen, Debitoren, Finanzbuchhaltung,
        /// Kreditoren, Sachkonten and SaldenListen are checked and editable, Anlagenbuchhaltung and
        /// OpListen are unchecked and locked, and Mandant is checked but locked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get { return false; }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get { return false; }
        }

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
            get { return true; }
        }

        public bool chk_Kreditoren_Checked
        {
            get { return true; }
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
            get { return true; }
        }

        public bool chk_Sachkonten_Checked
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Enabled
        {
            get { return true; }
        }

        public bool chk_SaldenListen_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Document preparation is reported as off, while free fields and the standard account-skip
        /// list are reported as on; each answer is a constant that cannot be changed through this
        /// class.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        public bool FreieFelder
        {
            get { return true; }
        }

        public bool skipKonten_Standard
        {
            get { return true; }
        }

        /// <summary>
        /// Of the two prefix modes, only prepending is offered: Voranstellen is enabled and
        /// Ersetzen is locked. Neither mode starts checked, and the prefix feature as a whole is
        /// reported as available.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get { return true; }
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
            get { return true; }
        }

        /// <summary>
        /// These prefixes (1 for customers, 7 for vendors) are placed in front of person account
        /// numbers when prefixing is on. For example, customer "10001" becomes "110001".
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get { return 1; }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get { return 7; }
        }

        /// <summary>
        /// Full type name. The last dot-separated part is used as provider name and in messages.
        /// </summary>
        public string NameDerKlasse
        {
            // Object.ToString yields the namespace-qualified type name,
            // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.MicrosoftDynamics365"; its last
            // dot-separated part, "MicrosoftDynamics365", is what the detection code stores as
            // Provider and equals the name listed in EmbeddedProvider.
            get { return this.ToString(); }
        }

        /// <summary>
        /// Decides whether a selected file set looks like this export: a glentry.txt posting file
        /// plus an index file.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Both flags start false, so an empty selection, or one missing either file, returns
            // false; the order of the files in the sequence does not matter.
            bool result = false;

            // The posting file must be named glentry.txt apart from letter case, so "GLEntry.txt"
            // counts but "GL Entry.txt" does not. The second test is looser and accepts any name
            // that contains "index", such as "index.xml" or "index_old.xml".
            string dokDateiDeb = "glentry.txt";     //Finanzbuchhaltung
            string dokDateiKred = "index";

            bool vorhandenDeb = false;
            bool vorhandenKred = false;

            foreach (string fileName in FremdanbieterInfos)
            {
                // Only the name part of each path is tested, so the two files may come from
                // different folders and still be accepted together.
                FileInfo fi = new FileInfo(fileName);

                // ist GLEntry.txt vorhanden
                if (fi.Name.ToLower().Equals(dokDateiDeb))
                {
                    vorhandenDeb = true;
                }
                
                // ist index.xml vorhanden
                if (fi.Name.ToLower().Contains(dokDateiKred))
                {
                    vorhandenKred = true;
                }
            }

            // ist GLEntry.txt und ein index.xml vorhanden
            if (vorhandenDeb & vorhandenKred)
            {
                result = true;
            }

            // Example: a selection of "...\GLEntry.txt" and "...\index.xml" returns true, while
            // "...\GLEntry.txt" together with "...\Customer.txt" returns false because no name
            // contains "index".
            return result;
        }

        /// <summary>
        /// Provider names this class answers to in SetControls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new list is created on every call, so a caller that changes the returned list does
            // not affect what the next call returns.
            List<string> liste = new List<string>();
            liste.Add("MicrosoftDynamics365");

            return liste;
        }
        /// <summary>
        /// True only when ProviderName equals one of the names from EmbeddedProvider, compared
        /// exactly and case-sensitively.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            EmbeddedProvider();

            // Example: "MicrosoftDynamics365" returns true, while "microsoftdynamics365" or the
            // same name with a trailing space returns false.
            foreach (string value in EmbeddedProvider())
            {
                if (value == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }
        #endregion

        #region Mandantenstamm

        /// <summary>
        /// Builds the client record from the export folder: supplier name and place, fiscal year,
        /// key ledger accounts and person account lengths. The returned list always holds exactly
        /// one entry; an empty Mandantennummer or Result false marks failure.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum,
                                                                     string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> mandantenListe = new List<Mandantenstamm>();                      // Liste der ermittelten Mandanten mit Wirtschaftsjahren
            FileInfo fi;
            // Analyse is needed only in manual mode, both for the manual file check and for the
            // error dialog that follows when that check fails.
            Analyse analyse = new Analyse();
            // This one record is filled section by section below. Apart from the "No" answer to
            // the short-account dialog, which returns a new empty record, it is the object that
            // ends up in the returned list.
            Mandantenstamm mandantenstamm = new Mandantenstamm(); // gefüllter Mandantenstamm der Anwendung


            // In manual mode the analysis decides Result. Otherwise detection always proceeds.
            if (ErkennungArt == "manuell")
            {
                #region Datenstruktur manuell 

                // Analye Manuelle Zuordnung der Daten
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);

                #endregion
            }
            else
            {
                // Automatic detection skips the manual file check and starts as valid; the index
                // count and the person account lengths below can still turn Result false.
                mandantenstamm.Result = true;
            }

            // mit Fehler beenden
            if (!mandantenstamm.Result)
            {

                #region Fehler = ungültig

                // An invalid manual selection returns a client with an empty number only when the
                // error dialog answers "OK". Any other answer falls through and returns the
                // unchanged client at the end.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenListe.Add(mandantenstamm);
                    return mandantenListe;
                }

                #endregion
            }
            else
            {
                // Ersttes Jahr wird in der DateiPathZeitraum ausgewertet
                List<string> files = new List<string>();

                // erlaubte Ordnerauswahl einschränken
                string SearchString = "index.xml";

                // The search descends into every subfolder, so a parent folder that holds two
                // yearly exports yields two index.xml paths and takes the branch below instead of
                // reading either of them.
                var files_Total = Directory.EnumerateFiles(PathZeitraum, SearchString.ToLower(), SearchOption.AllDirectories);
                files = files_Total.ToList<string>();

                // More than one index.xml under the chosen folder means several years or exports.
                // The client is returned with Result false and an empty number, and nothing
                // further is read.
                if (files.Count > 1)
                {
                    #region x Jahre gefunden

                    string Search = NameDerKlasse.Split('.').Last();
                    string result = mandantenstamm.Error_AnzahlJahre_Result(files.Count, Search).ToString();

                    files.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenListe.Add(mandantenstamm);
                    return mandantenListe;

                    #endregion
                }

                // The passed Faktoren is replaced by a fresh local instance. The caller's object
                // is not changed here; only Path_Import is set, so DatenfelderErmitteln searches
                // the chosen folder.
                faktoren = new Faktoren();
                // Calling DatenfelderErmitteln here already fills the column dictionaries during
                // client detection, and it can show its missing-index or missing-field dialogs
                // before any data is imported. The dictionary for glaccount.txt is what the
                // account searches below use to find the name and number columns.
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;

                #region Datenfelder 

                //Datenfelder ermitteln
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                #endregion

                // Dateien auswerten
                string dokDateiDeb = "customer.txt";    //Debitoren
                string dokDateiKredit = "vendor.txt";     //Kreditoren
                string dokDateiSach = "glaccount.txt";   //Sachkontenstamm

                // FirstOrDefault gives null when no index.xml was found; File.Exists(null) is
                // false, so both index sections are skipped and the client keeps no supplier name
                // and no fiscal year, while the ledger and person account steps still run.
                string firstFile = files.FirstOrDefault();
                List<string> datasuppliers = new List<string>();

                if (File.Exists(firstFile))
                {
                    #region Datenlieferant

                    fi = new FileInfo(firstFile);

                    // Loading and the tag search are not inside a try block here, so an index.xml
                    // that is not well-formed XML raises its exception to the caller of this
                    // method.
                    XmlDocument doc_XML_Index = new XmlDocument();
                    doc_XML_Index.Load(fi.FullName);
                    // GetElementsByTagName returns the DataSupplier elements at any depth under
                    // the root element, in document order, which is the order in which they
                    // overwrite the record below.
                    XmlNodeList xmlNL_URL_Index = doc_XML_Index.DocumentElement.GetElementsByTagName("DataSupplier");

                    for (int i = 0; i < xmlNL_URL_Index.Count; i++)
                    {
                        // The "/" is stripped from the DataSupplier inner XML so that closing tags
                        // look like opening tags. "<Name>A<Name><Location>B<Location>..." then
                        // splits on "<Name>"/"<Location>"/"<Comment>" into ["", "A", "", "B",
                        // ...]. Any "/" inside the name or location text is lost as well.
                        datasuppliers.Add(xmlNL_URL_Index[i].InnerXml.Replace("/", ""));
                    }

                    // Every supplier overwrites the same Mandantenstamm, so when several
                    // DataSupplier nodes exist, the last one wins.
                    for (int i = 0; i < datasuppliers.Count; i++)
                    {
                        string[] sep = { "<Name>", "<Location>", "<Comment>" };
                        // After the split, index 1 holds the name and index 3 the location. A
                        // DataSupplier without a Location tag leaves fewer than four parts and
                        // throws, and there is no catch here.
                        string[] datenlieferant = datasuppliers[i].Split(sep, StringSplitOptions.None);
                        // The escaped ampersand is written as "und" so that the name holds no XML
                        // entity. Only "&amp;" is handled.
                        string Name = datenlieferant[1].Replace("&amp;", "und");
                        string Ort = datenlieferant[3];

                        // The supplier name also serves as short name, so a name written as "Alpha
                        // &amp; Beta" in the XML ends up as "Alpha und Beta" in both Name1 and
                        // Kurzbezeichnung.
                        mandantenstamm.Name1 = Name;
                        mandantenstamm.Kurzbezeichnung = Name;
                        mandantenstamm.Ort = Ort;

                        // PathOriginalFibu is the folder that holds index.xml, which can be a
                        // subfolder of PathZeitraum because the search above is recursive.
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        // Provider gets the short class name, "MicrosoftDynamics365", the same
                        // value used in the year-count message above.
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }

                    #endregion
                }

                // The fiscal year is read in a second pass over the same index.xml; unlike the
                // supplier section, failures here are caught and shown as a notice instead of
                // leaving the method.
                if (File.Exists(firstFile))
                {
                    try
                    {
                        #region Wirtschaftsjahr

                        // URL texts name the table files, for example "custledgerentry.txt" or
                        // "glaccount.txt"; sorting them makes the search below visit the tables in
                        // name order rather than in XML order.
                        List<string> datasupplierTables = new List<string>();
                        fi = new FileInfo(firstFile);
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;

                        XmlDocument doc_XML_Analysis = new XmlDocument();
                        try
                        {
                            // If loading or the URL search fails, the empty catch leaves
                            // datasupplierTables empty or partly filled; with no names, no
                            // Validity range is found and the fiscal-year fields stay unset.
                            doc_XML_Analysis.Load(fi.FullName);
                            XmlNodeList xmlNL_URL_Analysis = doc_XML_Analysis.DocumentElement.GetElementsByTagName("URL");
                            // URLs of all tables are collected and sorted by name. The fiscal year
                            // is taken from the first sorted table that has a readable Validity
                            // range, not from a specific table.
                            for (int i = 0, l = xmlNL_URL_Analysis.Count - 1; i <= l; i++)
                            {
                                datasupplierTables.Add(xmlNL_URL_Analysis[i].InnerXml);
                            }
                            datasupplierTables = datasupplierTables.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {
                        }

                        // This first instance is replaced before anything is added, so
                        // ListeZeitraum only ever holds ranges for which both From and To were
                        // read.
                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> ListeZeitraum = new List<Zeitraum>();

                        XmlDocument doc_XML_Media = new XmlDocument();
                        // The index is loaded a third time to select the Table elements;
                        // "//Media//Table" finds Table nodes at any depth under any Media element.
                        doc_XML_Media.Load(fi.FullName);
                        XmlNodeList xmlNodeListTable = doc_XML_Media.DocumentElement.SelectNodes("//Media//Table");

                        try
                        {
                            for (int i = 0; i < datasupplierTables.Count; i++)
                            {
                                foreach (XmlNode tableXmlNode in xmlNodeListTable)
                                {
                                    // For every sorted name, all tables are compared against it,
                                    // so with tables "vendor.txt" and "custledgerentry.txt" the
                                    // range of "custledgerentry.txt" is collected first. A Table
                                    // with no URL child throws on InnerText, and the outer empty
                                    // catch then ends the whole search, keeping only the ranges
                                    // found so far.
                                    if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "") == (datasupplierTables[i] ?? ""))
                                    {
                                        // Validity is optional per table; a table without it adds
                                        // no range and the search moves on to the next table.
                                        XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("Validity");
                                        if (variableLengthsXmlNode != null)
                                        {
                                            try
                                            {
                                                // Only the first Validity child with both From and
                                                // To is used per table, because of the break.
                                                // Children missing either node throw and are skipped
                                                // through continue.
                                                foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                                {
                                                    zeitraum = new Zeitraum();
                                                    try
                                                    {
                                                        // Datei notes which table supplied the range; only
                                                        // Anfang and Ende are used afterwards.
                                                        zeitraum.Datei = datasupplierTables[i];
                                                        zeitraum.Anfang = variableXmlNode.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = variableXmlNode.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }
                                                    ListeZeitraum.Add(zeitraum);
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

                        // If no table had a usable Validity range, this whole section is skipped
                        // and the fiscal-year fields stay as they were before.
                        List<string> liste = new List<string>();
                        if (ListeZeitraum.Count > 0)
                        {
                            #region Zeitraum ermitteln

                            // Only the first collected range is turned into "Anfang;Ende". Later
                            // tables do not change the fiscal year.
                            foreach (var value in ListeZeitraum)
                            {
                                liste.Add(value.Anfang + ";" + value.Ende);
                                break;
                            }

                            // Joining with ";" and splitting again returns the pair: "2023-01-01"
                            // and "2023-12-31" come back as two elements. Only the first two
                            // elements are read below.
                            string[] Zeitraum = liste[0].Split(';');

                            // With fewer than two parts, no fiscal-year fields are set and the
                            // client keeps empty dates.
                            if (Zeitraum.Length > 1)
                            {
                                // With the de-DE culture, the "/" in these patterns stands for the
                                // culture's date separator ".", so "31.12.2023" matches
                                // "dd/MM/yyyy". Only the start date is tested against this list;
                                // the end date is not parsed at all.
                                string[] formats = {"dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                    "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                    "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"

                                };

                                DateTime startDateTime;

                                // amerikaische Schreibweise
                                if (DateTime.TryParseExact(Zeitraum[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out startDateTime))
                                {
                                    // After a match, day, month and year are cut at fixed
                                    // positions 0, 3 and 6, so "01.07.2023" gives "01", "07" and
                                    // "2023". The end date has to follow the same dd.MM.yyyy
                                    // layout, because it is cut the same way without a check of
                                    // its own.
                                    mandantenstamm.WjBeginn = Zeitraum[0];
                                    mandantenstamm.WjBeginnTag = Zeitraum[0].Substring(0, 2);
                                    mandantenstamm.WjBeginnMonat = Zeitraum[0].Substring(3, 2);
                                    mandantenstamm.WjBeginnJahr = Zeitraum[0].Substring(6, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEnde = Zeitraum[1];
                                    mandantenstamm.WjEndeTag = Zeitraum[1].Substring(0, 2);
                                    mandantenstamm.WjEndeMonat = Zeitraum[1].Substring(3, 2);
                                    mandantenstamm.WjEndeJahr = Zeitraum[1].Substring(6, 4);
                                }
                                else
                                {
                                    // Fallback for ISO-style dates: removing the hyphens turns
                                    // "2023-07-01" into "20230701", from which year, month and day
                                    // are cut at positions 0, 4 and 6 and joined as "01.07.2023".
                                    // A text shorter than eight characters throws here and ends in
                                    // the notice below.
                                    Zeitraum[0] = Zeitraum[0].Replace("-", string.Empty);
                                    Zeitraum[1] = Zeitraum[1].Replace("-", string.Empty);
                                    mandantenstamm.WjBeginnTag = Zeitraum[0].Substring(6, 2);
                                    mandantenstamm.WjBeginnMonat = Zeitraum[0].Substring(4, 2);
                                    mandantenstamm.WjBeginnJahr = Zeitraum[0].Substring(0, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                    mandantenstamm.WjEndeTag = Zeitraum[1].Substring(6, 2);
                                    mandantenstamm.WjEndeMonat = Zeitraum[1].Substring(4, 2);
                                    mandantenstamm.WjEndeJahr = Zeitraum[1].Substring(0, 4);
                                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                }
                            }
                            #endregion
                        }
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // Any error in the fiscal-year section is shown as a notice; the method
                        // carries on with account detection and keeps whichever year fields were
                        // already set.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                // Account detection and person account lengths share this try block, so an
                // exception anywhere in them skips the rest and continues with the saved-client
                // check, leaving the fields set so far in place.
                try
                {
                    #region SKR Daten ermitteln

                    List<string> sachkontenliste = new List<string>();
                    List<string> sachkontenzeilen = new List<string>();

                    // The first glaccount.txt returned by the recursive search is used. Without
                    // one, neither the key ledger accounts nor SkrParameter are touched, but the
                    // person account lengths are still determined.
                    var sachkonten = Directory.EnumerateFiles(PathZeitraum, dokDateiSach.Replace(" ", string.Empty).ToLower(), SearchOption.AllDirectories);
                    sachkontenliste = sachkonten.ToList<string>();

                    if (sachkontenliste.Count > 0)
                    {
                        // The file is read whole with the class-wide encoding, and each line is
                        // later split on a plain ";" without quote handling, unlike the table
                        // readers used by DatenEinlesen.
                        sachkontenzeilen = File.ReadAllLines(sachkontenliste[0], encoding).ToList<string>();

                        // Position
                        int posNo = 1;
                        // These are the default column positions for account name (1) and number
                        // (0), used when index.xml lacks those fields. Dict_Sachkonten keys keep
                        // their dots, so "Nr." can exist as a key; when both "Nr" and "Nr." are
                        // present, "Nr." wins.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int output)) posNo = output;

                        // Position
                        int pos = 0;

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int output2)) pos = output2;

                        // Position
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out int output3)) pos = output3;
 
                        #region Bank Daten

                        // Each search below scans the whole account list from the top, skips total
                        // and heading rows, and takes the first account whose name column,
                        // stripped of straight and typographic quotes and lower-cased, starts with
                        // a fixed label. For this search the label is "bank", which also matches a
                        // name like "Bankkonto 2".
                        string Bank = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            // Field 1 is read without a length check, so a line with a single
                            // field throws. The catch at the end of this block then abandons the
                            // remaining account searches and the person-account length detection
                            // too.
                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            // Total, heading and range-total rows are skipped before the name is
                            // matched. "bis-summe" and "von-summe" also contain "summe", so the
                            // first test on field 2 already catches them.
                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Bank
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                // The round-trip through Int64 drops leading zeros, so "01200"
                                // becomes "1200". A non-numeric number throws and aborts the rest
                                // of this block.
                                Bank = Convert.ToString(Convert.ToInt64(Bank));
                                // The break keeps the first hit, so a second bank account further
                                // down the list is not considered.
                                break;
                            }
                        }

                        #endregion

                        #region Forderungsbankverrechnung 4910

                        // Same scan for the label "ford lul"; a name such as "Ford LuL
                        // Verrechnung" matches once it is lower-cased.
                        string LuLVerrechnung = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // LuLVerrechnung
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                            {
                                LuLVerrechnung = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                LuLVerrechnung = Convert.ToString(Convert.ToInt64(LuLVerrechnung));
                                break;
                            }
                        }

                        #endregion

                        #region GeldTransit 1460

                        // Same scan for the label "geldtransit"; the first matching account
                        // number, without leading zeros, becomes GeldTransit.
                        string GeldTransit = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Geldtransit
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                GeldTransit = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                GeldTransit = Convert.ToString(Convert.ToInt64(GeldTransit));
                                break;
                            }

                        }
                        #endregion

                        #region Kasse 1000

                        // Same scan for "kasse"; here the name is lower-cased before the
                        // typographic quotes are removed, which gives the same result because
                        // those quote marks have no case.
                        string Kasse = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Kasse
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                            {

                                Kasse = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                break;
                            }

                        }
                        #endregion

                        #region Entgelte aus Erwerb Konzession 8180

                        // Same scan for the label "entgelt erworb konz"; a name has to start with
                        // that abbreviated wording to match.
                        string EGAusErwerbKons = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Entgelte aus Erwerb Konzession z. B. Alpha 8180, SKR04 8400             
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                            {
                                EGAusErwerbKons = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                EGAusErwerbKons = Convert.ToString(Convert.ToInt64(EGAusErwerbKons));
                                break;
                            }

                        }

                        #endregion

                        #region Edv-Software  0027

                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {
                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // EDV-Software
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                EGAusErwerbKons = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                EGAusErwerbKons = Convert.ToString(Convert.ToInt64(EGAusErwerbKons));
                                break;
                            }
                        }
                        #endregion

                        #region Bilanzeröffnungskonto 9000

                        // The label is spelled with "oe", so an account named with the umlaut,
                        // "Bilanzeröffnungskonto", does not match this search.
                        string EroeffnungsBilanz = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {
                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Eröffnungsbilanzkonto
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                            {
                                EroeffnungsBilanz = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                EroeffnungsBilanz = Convert.ToString(Convert.ToInt64(EroeffnungsBilanz));
                                break;
                            }

                        }
                        #endregion

                        #region Verbindlichkeiten LuL 3470

                        // Same scan for the label "verbdlk lul"; its result is the last of the
                        // seven values handed to SkrParameter below.
                        string VerbindlichLuL = string.Empty;
                        for (int i = 0; i < sachkontenzeilen.Count; i++)
                        {

                            if (sachkontenzeilen[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (sachkontenzeilen[i].Split(';').Count() > 2)
                            {

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }

                                if (sachkontenzeilen[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // Verbindlichkeiten LulVerb
                            if (sachkontenzeilen[i].Split(';').ElementAt(posNo).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                            {
                                VerbindlichLuL = sachkontenzeilen[i].Split(';').ElementAt(pos).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                VerbindlichLuL = Convert.ToString(Convert.ToInt64(VerbindlichLuL));
                                break;
                            }
                        }
                        #endregion

                        #region SKR Parameter

                        // The seven account numbers found above are handed over. Any of them stays
                        // empty when no row matched.
                        mandantenstamm.SkrParameter(mandantenstamm, Bank, LuLVerrechnung, GeldTransit, Kasse, EGAusErwerbKons, EroeffnungsBilanz, VerbindlichLuL);

                        // The ledger account length counts as detected only when SkrParameter
                        // filled it.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                        #endregion
                    }

                    #endregion

                    #region Personenkonten Länge

                    // Person account lengths are measured from the first column of customer.txt
                    // and vendor.txt; that column is fixed at index 0 here instead of coming from
                    // the field dictionaries.
                    List<string> deb = new List<string>();
                    List<string> deblines = new List<string>();

                    List<string> kred = new List<string>();
                    List<string> kredlines = new List<string>();

                    // personenkontenlaengen collects customer and vendor lengths together, while
                    // the other two lists keep them apart for Personen_Laengen.
                    List<int> personenkontenlaengen = new List<int>();
                    List<int> debitorenkontenlaengen = new List<int>();
                    List<int> kreditorenkontenlaengen = new List<int>();

                    // The first customer.txt under the folder is used; without one, only vendor
                    // lengths reach Personen_Laengen.
                    var debitoren = Directory.EnumerateFiles(PathZeitraum, dokDateiDeb.ToLower(), SearchOption.AllDirectories);
                    deb = debitoren.ToList<string>();

                    if (deb.Count > 0)
                    {

                        deblines = File.ReadAllLines(deb[0], encoding).ToList<string>();

                        for (int i = 0; i < deblines.Count; i++)
                        {
                            // Field 0 is taken before any check, so an empty line yields an empty
                            // string, fails the parse below and is not counted.
                            string line = deblines[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            // Parsing as double and printing again drops leading zeros and quotes,
                            // so "010001" counts as length 5. Header or text rows fail the parse
                            // and are not counted.
                            if (double.TryParse(line, out double number))
                            {

                                line = number.ToString();
                                personenkontenlaengen.Add(line.Length);
                                debitorenkontenlaengen.Add(line.Length);
                            }
                        }
                    }
                    deb.Clear();
                    deblines.Clear();

                    // vendor.txt is found the same way, by a recursive search that uses the first
                    // hit.
                    var kreditoren = Directory.EnumerateFiles(PathZeitraum, dokDateiKredit.ToLower(), SearchOption.AllDirectories);
                    kred = kreditoren.ToList<string>();

                    if (kred.Count > 0)
                    {

                        kredlines = File.ReadAllLines(kred[0], encoding).ToList<string>();

                        for (int i = 0; i < kredlines.Count; i++)
                        {
                            string line = kredlines[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            // Vendor lengths are collected into the same combined list as customer
                            // lengths, so Personen_Laengen sees both.
                            if (double.TryParse(line, out double number))
                            {
                                line = number.ToString();

                                personenkontenlaengen.Add(line.Length);
                                kreditorenkontenlaengen.Add(line.Length);
                            }

                        }
                    }
                    // Example: customers 10001 and 10002 and vendor 70001 give [5, 5], [5] and [5,
                    // 5, 5]. Afterwards LaengePersonenkonten is read as an integer; an empty or
                    // non-numeric value throws into the empty catch below, which continues with
                    // the saved-client check.
                    mandantenstamm.Personen_Laengen(mandantenstamm, debitorenkontenlaengen, kreditorenkontenlaengen, personenkontenlaengen);

                    // Personen_Laengen can reject the lengths. The client is then returned with an
                    // empty number so the caller treats it as unusable.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        mandantenListe.Add(mandantenstamm);
                        return mandantenListe;
                    }

                    // Person accounts shorter than five digits cannot be redirected by the prefix
                    // switch. "Yes" keeps the detected client. "No" returns a fresh, empty
                    // Mandantenstamm instead.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\n" +
                            "Bitte fertigen Sie eine Umleitungstabelle an.\r\n\r\n" +
                            "Diese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\n" +
                            "Wollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) == DialogResult.Yes)
                        {
                            // Answering Yes only clears the working lists and falls through to the
                            // common clean-up below, so the detected client is kept.
                            deb.Clear();
                            debitorenkontenlaengen.Clear();

                            kred.Clear();
                            kreditorenkontenlaengen.Clear();

                            personenkontenlaengen.Clear();

                            sachkontenliste.Clear();
                            sachkontenzeilen.Clear();

                            deblines.Clear();
                            kredlines.Clear();
                        }
                        else
                        {
                            deb.Clear();
                            debitorenkontenlaengen.Clear();

                            kred.Clear();
                            kreditorenkontenlaengen.Clear();

                            personenkontenlaengen.Clear();

                            sachkontenliste.Clear();
                            sachkontenzeilen.Clear();

                            deblines.Clear();
                            kredlines.Clear();

                            mandantenstamm = new Mandantenstamm();

                            mandantenListe.Add(mandantenstamm);
                            return mandantenListe;
                        }
                    }

                    // These Clear calls only release the temporary lists; they do not touch the
                    // client record.
                    deb.Clear();
                    debitorenkontenlaengen.Clear();

                    kred.Clear();
                    kreditorenkontenlaengen.Clear();

                    personenkontenlaengen.Clear();

                    sachkontenliste.Clear();
                    sachkontenzeilen.Clear();

                    deblines.Clear();
                    kredlines.Clear();

                    #endregion
                }
                catch (Exception)
                {
                }
                #region Mandantenstamm gespeichert

                //Mandantenstamm Prüfung
                string dokDateiMand = "dtb_mandant2.csv";     //Mandantenstamm

                // A previously saved client file in the folder overrides or completes the detected
                // values through MandantenstammGespeichert.
                List<string> FilesGespeichert = new List<string>();

                // dtb_mandant2.csv is searched recursively like the export files, and every match
                // found is passed on to MandantenstammGespeichert.
                FilesGespeichert = Directory.EnumerateFiles(PathZeitraum, dokDateiMand, SearchOption.AllDirectories).ToList<string>();

                if (FilesGespeichert.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, FilesGespeichert);
                }

                #endregion
            }

            // Reached after a completed detection, and also when an invalid manual selection's
            // dialog returns anything but OK; in that case the record comes back with the Result
            // set by the manual check.
            mandantenListe.Add(mandantenstamm);
            return mandantenListe;

        }
        #endregion

        #region Daten einlesen

        /// <summary>
        /// Reads master data, balances and postings for the areas switched on in faktoren. Ledger
        /// accounts are read before customers and vendors because all three share
        /// Dict_Abgleich_Saldenliste, which is reset here for each run.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
                                  Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            // Quelldateien auswerten
            string path_Debitoren = string.Empty;
            // Each path stays empty unless its file was found and its area is switched on in
            // faktoren; an empty path skips the matching reader further down.
            string path_Kreditoren = string.Empty;
            string path_Sachkonten = string.Empty;
            string path_Buchungen = string.Empty;
            string path_Buchungen_Debitoren = string.Empty;
            string path_Buchungen_Kreditoren = string.Empty;

            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            // Dateien auswerten
            string dokDateiDeb = "customer.txt";         //Debitoren
            string dokDateiKred = "vendor.txt";         //Kreditoren
            string dokDateiSach = "glaccount.txt";       //Sachkontenstamm
            string dokDateiBuch = "glentry.txt";         //Finanzbuchhaltung
            string dokDateiBuchDeb = "custledgerentry.txt";      //Finanzbuchhaltung Debitoren
            string dokDateiBuchKred = "vendorledgerentry.txt";   //Finanzbuchhaltung Kreditoren

            FileInfo fi;

            // alle Dateinamen der durch filter ausgewählten Dateien
            var files = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories);
            // All .txt files in Path_Import and its subfolders are candidates; names that match
            // none of the six table names are ignored.
            List<string> dataFiles = files.ToList<string>();

            #region Dateien

            // alle Dateinamen in der Liste dataFiles durchlaufen
            foreach (string file in dataFiles)
            {
                fi = new FileInfo(file);

                // Names are compared lower-cased with spaces removed, so "GL Entry.txt" also
                // matches "glentry.txt". When several folders hold the same name, the last one
                // found wins.
                string once = fi.Name.ToLower().Replace(" ", string.Empty);

                if (once.Equals(dokDateiDeb))
                {
                    // Master files are picked per area switch: customers need Chk_Debitoren,
                    // vendors Chk_Kreditoren and ledger accounts Chk_Sachkonten.
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Debitoren = fi.FullName;
                    }
                }

                if (once.Equals(dokDateiKred))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Kreditoren = fi.FullName;
                    }
                }

                if (once.Equals(dokDateiSach))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Sachkonten = fi.FullName;
                    }
                }

                if (once.Equals(dokDateiBuch))
                {
                    // All three posting files depend on the single switch Chk_Buchungen; customer
                    // and vendor entries have no switch of their own.
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fi.FullName;
                    }
                }

                if (once.Equals(dokDateiBuchDeb))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen_Debitoren = fi.FullName;
                    }
                }

                if (once.Equals(dokDateiBuchKred))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen_Kreditoren = fi.FullName;
                    }
                }
            }
            #endregion

            // Analyse diverser dok-Dateien
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            #region Sachkontenstamm
            // The column dictionaries are rebuilt from index.xml just before this, so every reader
            // below sees the positions of this import folder. Ledger accounts run first: if ledger
            // account 10000 already holds 200 and customer 10000 has 50, the comparison total
            // becomes 250 and ListeSaldenDebitoren gets no entry for 10000.
            if (!string.IsNullOrEmpty(path_Sachkonten))
            {
                Sachkontenstamm(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Debitorenstamm
            if (!string.IsNullOrEmpty(path_Debitoren))
            {
                // Customers are read before vendors, so a vendor whose new number equals a
                // customer's only adds to the comparison total and gets no line in
                // ListeSaldenKreditoren.
                Debitorenstamm(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Kreditorenstamm
            if (!string.IsNullOrEmpty(path_Kreditoren))
            {
                Kreditorenstamm(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Buchungen Debitoren
            // Customer and vendor ledger entries are added before G/L entries into the same
            // ListeBuchung, so that list holds them in this order.
            if (!string.IsNullOrEmpty(path_Buchungen_Debitoren))
            {
                Buchungen_Debitoren_9090(path_Buchungen_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Buchungen Kreditoren
            if (!string.IsNullOrEmpty(path_Buchungen_Kreditoren))
            {
                Buchungen_Kreditoren_9090(path_Buchungen_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Buchungen Sachkonten
            if (!string.IsNullOrEmpty(path_Buchungen))
            {
                Buchungen_Sachkonten_9090(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

        }
        /// <summary>
        /// Fills the name-to-column dictionaries from the index.xml found first under Path_Import.
        /// The position is the running count of VariableLength children that have a Name, starting
        /// at 0. Dots are removed from names except for glaccount.txt, so "Document No." is looked
        /// up as "Document No" but ledger fields keep "No.".
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            //Debitoren                                               Begriff,  Nr
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();

            //Kreditoren                                              Begriff,  Nr
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();

            //Sachkonten                                              Begriff,  Nr
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();

            //Buchungen Sachkonten                                    Begriff,  Nr
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            //Buchungen Debitoren                                     Begriff,  Nr
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();

            //Buchungen Kreditoren                                    Begriff,  Nr
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();

            // alle Dateinamen der durch filter ausgewählten Dateien
            string SearchString = "index.xml";

            // The six dictionaries were just replaced with empty ones, so a second call discards
            // the positions from the first. When no index.xml exists anywhere under Path_Import,
            // they stay empty, no message is shown, and the table readers then find no number
            // columns.
            var file_Namen = Directory.EnumerateFiles(faktoren.Path_Import, SearchString.ToLower(), SearchOption.AllDirectories);
            List<string> Namen_der_Dateien = file_Namen.ToList<string>();


            if (Namen_der_Dateien.Count > 0)
            {

                // The index file's path is treated as a DirectoryInfo so that Parent yields its
                // folder. The file is then reloaded from there.
                DirectoryInfo di = new DirectoryInfo(Namen_der_Dateien.First());
                di = di.Parent;


                #region index.xml Einzeldatei vorhanden

                // A missing index.xml in that folder is reported, and all dictionaries stay empty.
                if (File.Exists(Path.Combine(di.FullName, "index.xml")))
                {

                    XmlDocument doc_XML = new XmlDocument();

                    try
                    {
                        doc_XML.Load(Path.Combine(di.FullName, SearchString));
                        // Each Table under Media is compared with the six known file names by its
                        // lower-cased URL; as the comparison is for equality, a table fills at
                        // most one dictionary.
                        XmlNodeList xmlNodeListTable = doc_XML.DocumentElement.SelectNodes("//Media//Table");

                        // A Table without a URL child throws on InnerText; the outer catch then
                        // shows the index error, and the tables after it are not read.
                        foreach (XmlNode tableXmlNode in xmlNodeListTable)
                        {

                            // Bezeichnung = customer.txt
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("customer.txt"))
                            {
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    // z is the column index: if the named fields are "No", "Name"
                                    // and "Address", they get 0, 1 and 2, matching the field order
                                    // of each customer.txt line.
                                    int z = 0;

                                    // A child without a Name node is skipped before z++, so it
                                    // does not take up a position. This only lines up with the
                                    // data when every column has a name.
                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            // Dots are removed from both Feld and Description, so
                                            // lookups use names such as "VAT Registration No" or
                                            // "Net Change (LCY)"; spaces and parentheses remain.
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Duplicate field names keep the position of their first
                                        // occurrence.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, z);
                                        }

                                        z++;

                                    }

                                }
                                catch (Exception)
                                {
                                    // A table without VariableLength throws on ChildNodes and
                                    // moves on to the next table, leaving that dictionary empty.
                                    continue;
                                }
                            }



                            // Bezeichnung = vendor.txt    
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendor.txt"))
                            {
                                // vendor.txt follows the same rules and fills Dict_Kreditoren,
                                // which Kreditorenstamm reads.
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int z = 0;

                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, z);
                                        }

                                        z++;

                                    }

                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }


                            // Bezeichnung = glaccount.txt
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("glaccount.txt"))
                            {
                                // glaccount.txt fills Dict_Sachkonten with names that keep their
                                // dots, which is why Sachkontenstamm looks up "No." while the
                                // other readers use dot-free names such as "Document No".
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int z = 0;

                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText;
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, z);
                                        }

                                        z++;

                                    }

                                }
                                catch (Exception)
                                {
                                    continue;
                                }

                            }

                            // Bezeichnung = glentry.txt
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("glentry.txt"))
                            {

                                // glentry.txt fills Dict_Buchungen_Sachkonten, the dictionary
                                // whose required fields are checked in the Result section below.
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int z = 0;

                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, z);
                                        }

                                        z++;
                                    }

                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Bezeichnung = custledgerentry.txt
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("custledgerentry.txt"))
                            {
                                // custledgerentry.txt fills Dict_Buchungen_Debitoren for the
                                // customer ledger reader.
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int z = 0;

                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(datenfeld.Description, z);
                                        }

                                        z++;
                                    }

                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Bezeichnung = vendorledgerentry.txt
                            if ((tableXmlNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendorledgerentry.txt"))
                            {

                                // vendorledgerentry.txt fills Dict_Buchungen_Kreditoren. Its catch
                                // has no continue, but as this is the last test in the loop body
                                // the next table is taken either way.
                                XmlNode variableLengthsXmlNode = tableXmlNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int z = 0;

                                    foreach (XmlNode variableXmlNode in variableLengthsXmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = variableXmlNode.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(datenfeld.Description, z);
                                        }

                                        z++;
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
                        // A broken index.xml leaves the dictionaries partly filled, and conversion
                        // goes on with whatever was read.
                        MessageBox.Show(ex.Message + "\r\n\r\n" +
                                        "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\n" +
                                        "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // This notice appears when the folder of the index.xml found above does not
                    // contain that file; all dictionaries then stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                                    "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                #endregion

                #region Result

                // The required G/L entry fields are only reported in a message box; reading
                // continues anyway. Missing "Transaction No" later makes every G/L entry line be
                // skipped.
                bool ResultBoundBuchungenSachkonten = true;
                bool ResultBoundBuchungenSachkontenDocumentDate = true;
                bool ResultBoundBuchungenSachkontenTransactionNo = true;
                bool ResultBoundBuchungenSachkontenSourceType = true;
                string Error_Sachkonten = string.Empty;

                // The checks use dot-free keys, so "Transaction No." in index.xml is found as
                // "Transaction No"; the message line for the posting group keeps the dotted
                // spelling of the export.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Document Date"))
                {
                    ResultBoundBuchungenSachkonten = false;
                    Error_Sachkonten += "Buchungen Sachkonten haben kein Feld => Document Date" + "\r\n";

                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaction No"))
                {
                    ResultBoundBuchungenSachkontenDocumentDate = false;
                    Error_Sachkonten += "\r\nBuchungen Sachkonten haben kein Feld => Transaction No" + "\r\n";

                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Source Type"))
                {
                    ResultBoundBuchungenSachkontenTransactionNo = false;
                    Error_Sachkonten += "\r\nBuchungen Sachkonten haben kein Feld => Source Type" + "\r\n";

                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Source No"))
                {
                    ResultBoundBuchungenSachkontenSourceType = false;
                    Error_Sachkonten += "\r\nBuchungen Sachkonten haben kein Feld => Source No" + "\r\n";

                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("VAT Prod Posting Group"))
                {
                    ResultBoundBuchungenSachkontenSourceType = false;
                    Error_Sachkonten += "\r\nBuchungen Sachkonten haben kein Feld => VAT Prod. Posting Group" + "\r\n";

                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Global Dimension 1 Code"))
                {
                    ResultBoundBuchungenSachkontenSourceType = false;
                    Error_Sachkonten += "\r\nBuchungen Sachkonten haben kein Feld => Global Dimension 1 Code" + "\r\n";

                }

                // A single dialog lists all missing fields; lacking "Source Type" and "Source No",
                // for example, shows both lines together.
                if (!ResultBoundBuchungenSachkonten || !ResultBoundBuchungenSachkontenDocumentDate || !ResultBoundBuchungenSachkontenTransactionNo || !ResultBoundBuchungenSachkontenSourceType)
                {
                    MessageBox.Show(Error_Sachkonten + "\r\n\r\n" +
                                    "Bitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                #endregion

                Namen_der_Dateien.Clear();
            }
        }

        /// <summary>
        /// Reads customer master rows into ListeStammDebitoren and, when "Net Change (LCY)" exists,
        /// their balances into ListeSaldenDebitoren.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData returns the file as field arrays split on ";" with the class-wide
            // encoding, and the rows are handled in that order.
            List<string[]> dataLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            // zeile counts every row, skipped ones included, so the number passed to ErrorResult
            // is the row's position in dataLines.
            int zeile = 0;
            foreach (string[] a in dataLines)
            {
                // Record, balance and second address line are created fresh for each row, so
                // nothing carries over from a skipped row.
                Personenkonto personenkonto = new Personenkonto();
                Saldo saldo = new Saldo();
                string Strasse2 = string.Empty;

                zeile++;

                try
                {
                    // The fiscal-year start is used as the record date, and every record gets the
                    // new client number from faktoren.
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;


                    // Without a "No" column every row is skipped, so no customer is read at all.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("No", out int output))
                    {
                        personenkonto.AltKonto = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The prefix goes in front before parsing, so the account becomes
                            // prefix plus number. Leading zeros of the number survive because they
                            // are no longer leading: "1" + "00042" parses as 100042.
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        }

                        // KONTO is set only for numeric numbers. A non-numeric number leaves it at
                        // its default and is caught just below.
                        if (Double.TryParse(personenkonto.AltKonto, out double number))
                        {
                            // Without the prefix, a raw "00042" is stored as "42" in both AltKonto
                            // and KONTO, because number.ToString drops leading zeros.
                            personenkonto.AltKonto = number.ToString();
                            personenkonto.KONTO = personenkonto.AltKonto;
                        }

                        if (!(Double.TryParse(personenkonto.KONTO, out number)))
                        {
                            // Non-numeric accounts are listed as rejected, unless a
                            // chart-of-accounts change is active, in which case they are dropped
                            // silently.
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // Scales the number to the target length. For example, 10001 times 10
                        // gives 100010. The multiplied value must still fit Int64.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Out-of-range accounts are listed and skipped when the dialog answers OK.
                        // Any other answer ends the whole customer import, leaving the rows read
                        // so far unsorted.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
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
                        // Rows are skipped when the dictionary has no number column.
                        continue;  // in der space-Zeile kommt keine Kontonummer vor
                    }

                    // The lookups below fill optional fields; a field missing from index.xml
                    // leaves its property untouched, and a position beyond a short row throws into
                    // the row error dialog.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out output))
                    {
                        personenkonto.KURZBEZ = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;

                        // An empty name gets a placeholder so that the account can still be
                        // created.
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }
                    }

                    // The second name line is looked up as "Name2", without a space, so it fills
                    // only when index.xml uses that spelling.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out output))
                    {
                        personenkonto.BEZEICHNUNG2 = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Address", out output))
                    {
                        personenkonto.STRASSE = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Address 2", out output))
                    {
                        Strasse2 = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // Field names are matched exactly as written, with dots removed, and mix
                    // German names such as "PLZCode" and "Telefonnr" with English ones such as
                    // "City"; an export using other names leaves those fields untouched.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out output))
                    {
                        personenkonto.PLZ = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("City", out output))
                    {
                        personenkonto.ORT = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        // An empty city falls back to the second address line, which is only
                        // filled when "Address 2" exists.
                        if (string.IsNullOrEmpty(personenkonto.ORT))
                        {
                            personenkonto.ORT = Strasse2;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out output))
                    {
                        // Every "DE" inside the field becomes "D", so "DE" becomes "D".
                        // LandIsoCode keeps the original code, and only when it has exactly two
                        // characters.
                        personenkonto.LAND = a[output].Replace("\"", "").Replace("DE","D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    // When both spellings of the country column exist, this later one wins.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out output))
                    {
                        personenkonto.LAND = a[output].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    // Telefonnr
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out output))
                    {
                        personenkonto.TELEFON1 = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // E-Mail
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out output))
                    {
                        personenkonto.EMAIL = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // USt-IdNr.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("VAT Registration No", out output))
                    {
                        personenkonto.USTID = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // Zuordnung/Verdichtung
                    string account = string.Empty;

                    // Dict_Verdichtung is keyed by AltKonto after prefix and normalisation, so
                    // with prefix 1 a mapping has to use "110001" rather than "10001".
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        account = Dict_Verdichtung[personenkonto.AltKonto];
                    }
                    personenkonto.VERDICHTKONTO = account;

                    // A collective account, if mapped, is converted into the new chart of
                    // accounts. It must be numeric for Int64.
                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    // TypKonto "D" marks the customer records; the vendor reader sets "K" instead.
                    personenkonto.TypKonto = "D";

                    // The master record is stored before the balance is read, so an error in the
                    // balance part goes to the row dialog with the customer already listed.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                    // "Net Change (LCY)" is parsed with the current culture, not de-DE. A positive
                    // change goes to debit and a negative one to credit; for example, -250.5 gives
                    // JvkZHaben 250.5 and EndSaldo -250.5.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Net Change (LCY)", out output))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

                        // Veränderung im Jahr
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble((a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())), 2);

                        // Example: a Net Change of 500 gives JahrBewegung 500 and JvkzSoll 500,
                        // and EndSaldo is then computed as 500 when JvkZHaben was not set.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // Balances are merged per new account number. The key is shared with
                        // ledger and vendor balances, so a number already used there only adds to
                        // the comparison total: Find in the customer list then returns null and
                        // the balance is not listed.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            // The running comparison total grows even when the listed balance
                            // belongs to another list: 200 from a ledger account plus 50 from this
                            // customer gives 250.
                            double Wert = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Wert + saldo.EndSaldo;

                            Saldo Finde = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);

                            if (Finde != null)
                            {
                                // Every opening, yearly and monthly debit and credit field, with
                                // fourteen monthly slots on each side, is added onto the balance
                                // already listed for this account number.
                                Finde.EbSoll += saldo.EbSoll;
                                Finde.EbHaben += saldo.EbHaben;
                                Finde.EbSaldo += saldo.EbSaldo;

                                Finde.JvkzSoll += saldo.JvkzSoll;
                                Finde.JvkZHaben += saldo.JvkZHaben;

                                Finde.EndSaldo += saldo.EndSaldo;

                                Finde.Soll01 += saldo.Soll01;
                                Finde.Soll02 += saldo.Soll02;
                                Finde.Soll03 += saldo.Soll03;
                                Finde.Soll04 += saldo.Soll04;
                                Finde.Soll05 += saldo.Soll05;
                                Finde.Soll06 += saldo.Soll06;
                                Finde.Soll07 += saldo.Soll07;
                                Finde.Soll08 += saldo.Soll08;
                                Finde.Soll09 += saldo.Soll09;
                                Finde.Soll10 += saldo.Soll10;
                                Finde.Soll11 += saldo.Soll11;
                                Finde.Soll12 += saldo.Soll12;
                                Finde.Soll13 += saldo.Soll13;
                                Finde.Soll14 += saldo.Soll14;

                                Finde.Haben01 += saldo.Haben01;
                                Finde.Haben02 += saldo.Haben02;
                                Finde.Haben03 += saldo.Haben03;
                                Finde.Haben04 += saldo.Haben04;
                                Finde.Haben05 += saldo.Haben05;
                                Finde.Haben06 += saldo.Haben06;
                                Finde.Haben07 += saldo.Haben07;
                                Finde.Haben08 += saldo.Haben08;
                                Finde.Haben09 += saldo.Haben09;
                                Finde.Haben10 += saldo.Haben10;
                                Finde.Haben11 += saldo.Haben11;
                                Finde.Haben12 += saldo.Haben12;
                                Finde.Haben13 += saldo.Haben13;
                                Finde.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An answer of OK to the error dialog skips just this row. Any other answer
                    // ends the import of the file.
                    if (personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The parsed rows are no longer needed once the master records are built.
            dataLines.Clear();

            // Sortierung

            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // The master sort converts KONTO to Int64; if that fails for any record, the empty
            // catch keeps the list in reading order instead of ending the import.
            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Reads vendor master rows. This mirrors the customer import, except that the prefix is
        /// Praefix_Kreditor, the range is Neu_Skr_*_Kreditoren and the balance sign is inverted.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Vendor rows use the same split and encoding as customer rows, and zeile again counts
            // every row for the error dialog.
            List<string[]> dataLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;
            foreach (string[] a in dataLines)
            {
                Personenkonto personenkonto = new Personenkonto();
                Saldo saldo = new Saldo();
                string Strasse2 = string.Empty;

                zeile++;

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("No", out int output))
                    {
                        personenkonto.AltKonto = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // With a vendor prefix of 7, "20005" becomes "720005" before parsing,
                            // matching the prefix that the vendor ledger reader adds to "Vendor
                            // No".
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;
                        }

                        if (Double.TryParse(personenkonto.AltKonto, out double number))
                        {
                            personenkonto.AltKonto = number.ToString();
                            personenkonto.KONTO = personenkonto.AltKonto;
                        }

                        if (!(Double.TryParse(personenkonto.KONTO, out number)))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The vendor range from faktoren is used here; an out-of-range number goes
                        // through the same OK-or-stop dialog as for customers.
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
                        continue;  // in der space-Zeile kommt keine Kontonummer vor
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out output))
                    {
                        personenkonto.KURZBEZ = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;

                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out output))
                    {
                        personenkonto.BEZEICHNUNG2 = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Address", out output))
                    {
                        personenkonto.STRASSE = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Address 2", out output))
                    {
                        Strasse2 = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out output))
                    {
                        personenkonto.PLZ = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("City", out output))
                    {
                        personenkonto.ORT = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (string.IsNullOrEmpty(personenkonto.ORT))
                        {
                            personenkonto.ORT = Strasse2;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out output))
                    {
                        personenkonto.LAND = a[Convert.ToInt32(output)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out output))
                    {
                        personenkonto.LAND = a[Convert.ToInt32(output)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            personenkonto.LandIsoCode = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }


                    // Telefonnr
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out output))
                    {
                        personenkonto.TELEFON1 = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // E-Mail
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out output))
                    {
                        personenkonto.EMAIL = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // USt-IdNr.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("VAT Registration No", out output))
                    {
                        personenkonto.USTID = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // Zuordnung/Verdichtung
                    string account = string.Empty;

                    // The collective-account mapping shares Dict_Verdichtung with customers and is
                    // keyed by the prefixed, normalised vendor number.
                    if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                    {
                        account = Dict_Verdichtung[personenkonto.AltKonto];
                    }
                    personenkonto.VERDICHTKONTO = account;

                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                    {
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                    }

                    personenkonto.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Net Change (LCY)", out output))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

                        // Veränderung im Jahr
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble((a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())) * -1, 2);

                        // The sign was flipped when the value was read: a Net Change of 300
                        // becomes -300, giving JvkZHaben 300 and EndSaldo -300, while -120 gives
                        // JvkzSoll 120 and EndSaldo 120.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;

                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // A number already taken by a ledger or customer balance only adds to the
                        // comparison total; Find then searches the vendor list and, without an
                        // earlier vendor of that number, finds nothing to merge into.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double Wert = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Wert + saldo.EndSaldo;

                            Saldo Finde = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);

                            if (Finde != null)
                            {
                                Finde.EbSoll += saldo.EbSoll;
                                Finde.EbHaben += saldo.EbHaben;
                                Finde.EbSaldo += saldo.EbSaldo;

                                Finde.JvkzSoll += saldo.JvkzSoll;
                                Finde.JvkZHaben += saldo.JvkZHaben;

                                Finde.EndSaldo += saldo.EndSaldo;

                                Finde.Soll01 += saldo.Soll01;
                                Finde.Soll02 += saldo.Soll02;
                                Finde.Soll03 += saldo.Soll03;
                                Finde.Soll04 += saldo.Soll04;
                                Finde.Soll05 += saldo.Soll05;
                                Finde.Soll06 += saldo.Soll06;
                                Finde.Soll07 += saldo.Soll07;
                                Finde.Soll08 += saldo.Soll08;
                                Finde.Soll09 += saldo.Soll09;
                                Finde.Soll10 += saldo.Soll10;
                                Finde.Soll11 += saldo.Soll11;
                                Finde.Soll12 += saldo.Soll12;
                                Finde.Soll13 += saldo.Soll13;
                                Finde.Soll14 += saldo.Soll14;

                                Finde.Haben01 += saldo.Haben01;
                                Finde.Haben02 += saldo.Haben02;
                                Finde.Haben03 += saldo.Haben03;
                                Finde.Haben04 += saldo.Haben04;
                                Finde.Haben05 += saldo.Haben05;
                                Finde.Haben06 += saldo.Haben06;
                                Finde.Haben07 += saldo.Haben07;
                                Finde.Haben08 += saldo.Haben08;
                                Finde.Haben09 += saldo.Haben09;
                                Finde.Haben10 += saldo.Haben10;
                                Finde.Haben11 += saldo.Haben11;
                                Finde.Haben12 += saldo.Haben12;
                                Finde.Haben13 += saldo.Haben13;
                                Finde.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            dataLines.Clear();

            // Sortierung
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                // As for customers, a KONTO that fails the Int64 conversion leaves the master list
                // unsorted through the empty catch.
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Reads ledger accounts. Master rows are collected, de-duplicated by new account number
        /// (the first wins) and sorted. Sub-accounts and Net Change balances are kept separately.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Rows are collected here first so that the accounts mapping to one new number can be
            // reduced to the first one after the whole file is read.
            List<Sachkonto> listeSachkonto_UEK = new List<Sachkonto>();

            List<string[]> dataLines = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            // Zeile
            int zeile = 0;

            foreach (string[] a in dataLines)
            {
                zeile++;

                // Account, sub-account and balance are created fresh per row; the sub-account is
                // stored only when the row's number carries a sub-level.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Saldo saldo = new Saldo();

                try
                {

                    #region Zusatzergebnisse

                    // Total and heading rows are skipped. Field 1 is read unchecked, so a
                    // one-field row throws and goes to the row error dialog.
                    if (a[1].Replace("\"", "").ToLower().Contains("summe"))
                    {
                        continue;
                    }

                    // Heading and total rows are recognised from fields 2 and 3 only when the row
                    // is long enough to contain them.
                    if (a.Length > 2)
                    {
                        if (a[2].Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }

                        if (a[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                        {
                            continue;
                        }

                        if (a[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                        {
                            continue;
                        }

                        if (a[2].Replace("\"", "").ToLower().Contains("von-summe"))
                        {
                            continue;
                        }
                    }

                    if (a.Length > 3)
                    {

                        // Field 3 is tested for the umlaut spelling "überschrift", while field 2
                        // is tested for "ueberschrift".
                        if (a[3].Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }

                    #endregion

                    // Record date and client number come from faktoren, as for the person
                    // accounts.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Dictionary - Position Sachkonten: Kontonummer
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("No.", out int output))
                    {
                        sachkonto.AltKonto = a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().ToString();

                        if (Double.TryParse(sachkonto.AltKonto, out double number))
                        {
                            // A numeric old number is normalised first, so "0480" becomes "480"
                            // before the chart conversion.
                            sachkonto.AltKonto = number.ToString();

                        }

                        // The old number is converted into the new chart of accounts. The result
                        // can be non-numeric or "0", and both cases are dropped just below.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!(Double.TryParse(sachkonto.KONTO, out number)))
                        {

                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (sachkonto.KONTO == "0")
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // verwendet man die falsche Provider-Klasse und wird dabei die index.xml nicht in der Analyse durchlaufen, dann ist output leer
                        // z. B. kein .Account No. im Dictionary vorhanden

                        continue;  // in der space-Zeile kommt keine Kontonummer vor
                    }

                    // Dictionary - Position Sachkonten: Kontobeschreibung - Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out output))
                    {
                        sachkonto.KURZBEZ = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        sachkonto.BEZEICHNUNG = a[Convert.ToInt32(output)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }

                    // SKR ermitteln
                    // unterLAEUFE_Konto ist im Prinzip das gewandelte sachkonto
                    string[] UnterEbene = sachkonto.KONTO.Split('.');

                    // A converted number with a dot, such as "1200.10", is split: KONTO becomes
                    // "1200", and "10" goes to UnterkontoSachkontoErmitteln together with the
                    // description and the main account.
                    if (UnterEbene.Length > 1)
                    {
                        sachkonto.KONTO = UnterEbene[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                                                faktoren.Wj_Beginn,
                                                                UnterEbene[1],      // .Account Subcategory Code
                                                                sachkonto.BEZEICHNUNG,
                                                                UnterEbene[0]       // .Account Category Code
                                                                );
                        // The description now belongs to the sub-account, so the main account
                        // record keeps empty names.
                        sachkonto.KURZBEZ = string.Empty;
                        sachkonto.BEZEICHNUNG = string.Empty;
                    }

                    if (Double.TryParse(sachkonto.KONTO, out double number3))
                    {
                        // Only numeric numbers are extended here; a non-numeric one is listed as
                        // rejected or, with an active chart change, dropped without notice, as at
                        // the first check.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                        }
                        continue;
                    }

                    // Account 9007 of the new chart is forced to account type "0" and record type
                    // "KA".
                    if (sachkonto.KONTO == "9007")
                    {
                        sachkonto.KONTENART = "0";
                        sachkonto.SATZART = "KA";
                    }

                    // Kept in a temporary list so that duplicates can be removed after all rows
                    // are read.
                    listeSachkonto_UEK.Add(sachkonto);

                    // The sub-account is stored when its SATZARTUKTO reads "UK"; rows without a
                    // dot in their number never call UnterkontoSachkontoErmitteln.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }


                    // Net Change

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Net Change", out output))
                    {
                        // The master account was added to the temporary list above, so a
                        // skip-flagged account stays in master data and only its balance is left
                        // out.
                        saldo.AltKonto = sachkonto.AltKonto;

                        // Übernahme 2120 Saldenvortrag 
                        bool SkipKonto = false;
                        if (Double.TryParse(saldo.AltKonto, out number3))
                        {

                            // Numeric numbers reach SkipKonto_Check in their Int64 form,
                            // non-numeric ones as read.
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (SkipKonto)
                        {
                            continue;
                        }

                        // The balance uses the new number and the short description, which is
                        // empty when the account was split into a sub-account.
                        saldo.KONTO = sachkonto.KONTO;
                        saldo.BEZEICHNUNG = sachkonto.KURZBEZ;

                        // Veränderung im Jahr
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble((a[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd())), 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;


                        // Balances are merged by new number: old accounts 1200 and 1210 that both
                        // convert to 1800 give one balance line whose values are summed, while
                        // only the first of them becomes master data.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double Wert = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = Wert + saldo.EndSaldo;

                            Saldo Finde = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);

                            if (Finde != null)
                            {
                                Finde.EbSoll += saldo.EbSoll;
                                Finde.EbHaben += saldo.EbHaben;
                                Finde.EbSaldo += saldo.EbSaldo;

                                Finde.JvkzSoll += saldo.JvkzSoll;
                                Finde.JvkZHaben += saldo.JvkZHaben;

                                Finde.EndSaldo += saldo.EndSaldo;

                                Finde.Soll01 += saldo.Soll01;
                                Finde.Soll02 += saldo.Soll02;
                                Finde.Soll03 += saldo.Soll03;
                                Finde.Soll04 += saldo.Soll04;
                                Finde.Soll05 += saldo.Soll05;
                                Finde.Soll06 += saldo.Soll06;
                                Finde.Soll07 += saldo.Soll07;
                                Finde.Soll08 += saldo.Soll08;
                                Finde.Soll09 += saldo.Soll09;
                                Finde.Soll10 += saldo.Soll10;
                                Finde.Soll11 += saldo.Soll11;
                                Finde.Soll12 += saldo.Soll12;
                                Finde.Soll13 += saldo.Soll13;
                                Finde.Soll14 += saldo.Soll14;

                                Finde.Haben01 += saldo.Haben01;
                                Finde.Haben02 += saldo.Haben02;
                                Finde.Haben03 += saldo.Haben03;
                                Finde.Haben04 += saldo.Haben04;
                                Finde.Haben05 += saldo.Haben05;
                                Finde.Haben06 += saldo.Haben06;
                                Finde.Haben07 += saldo.Haben07;
                                Finde.Haben08 += saldo.Haben08;
                                Finde.Haben09 += saldo.Haben09;
                                Finde.Haben10 += saldo.Haben10;
                                Finde.Haben11 += saldo.Haben11;
                                Finde.Haben12 += saldo.Haben12;
                                Finde.Haben13 += saldo.Haben13;
                                Finde.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (sachkonto.ErrorResult(ex, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Only the first account per new number is kept. Later old accounts that map to the
            // same number are not added as master data.
            foreach (IGrouping<string, Sachkonto> group in listeSachkonto_UEK.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }

            // The temporary list and the parsed rows are cleared once the distinct accounts have
            // been copied.
            listeSachkonto_UEK.Clear();
            dataLines.Clear();

            // Sortierung

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Sub-accounts are ordered by main account, then by sub-account number. Both must be
            // Int64, or this throws.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads G/L entries like Buchungen_Sachkonten_9090, but collects them in a local list for
        /// Buchungen_Einzeln_BSL4, redirects skip-flagged accounts to the originating person
        /// account, prefixes person contra accounts and gives opening-balance postings posting key
        /// "7".
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> liste_Buchungen_Einzeln = new List<Buchung>();
            // de-DE governs only the amount conversions; the dates below go through
            // DateTime.TryParse with the current culture.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");

            int n = 0;
            // The finally block disposes the reader also when a refused error dialog ends the
            // method early.
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string current;
                current = sr.ReadLine();

                // Reading stops at the first blank line, so any lines after it are not read.
                while (!string.IsNullOrEmpty(current))
                {
                    n++;
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    // dataLines holds the fields of the current line only, and
                    // Personenkonto_Herkunft starts empty for every line.
                    string[] dataLines;
                    string Personenkonto_Herkunft = string.Empty;

                    #region Trennung der Textfelder
                    try
                    {

                        // The line is first parsed with quoted fields; a line whose quoting breaks
                        // those rules is parsed again with quotes as ordinary characters, and the
                        // Replace calls below strip them. As the parser reads a StringReader over
                        // this one line, a quoted field cannot run into the next line.
                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = true;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = false;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }

                    #endregion

                    try
                    {
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Entries whose balance account type is "anlage" are dropped before
                        // anything else is read; the type stays in BU_FREIESFELD13 and later
                        // decides the contra prefix.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account Type", out int output))
                        {
                            buchung.BU_FREIESFELD13 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Posting Date", out output))
                        {
                            buchung.BUCHUNGSDATUMTAG = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // BuchungsDatumTag_Pruefung receives the posting date as read, before
                            // it is rebuilt.
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren); // Pruefung

                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime number))
                            {

                                string Tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string Monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (Monat.Length == 2)
                                {
                                    Monat = "0" + Monat;
                                }
                                string Jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = Tag + Monat + Jahr;

                                // The fiscal-year month is worked out from faktoren.Wj_Beginn and
                                // the rebuilt date; calendar month and year are parsed back from
                                // the same text.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source Type", out output))
                        {
                            buchung.Herkunftskz = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Source No is read as person account only for Source Type "debitor" or
                        // "kreditor", compared in lower case. With prefixing on, debtor "10001"
                        // and prefix 1 give "110001".
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source No", out output))
                        {
                            if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                Personenkonto_Herkunft = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    // Personenkonten angestellt
                                    if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        Personenkonto_Herkunft = faktoren.Praefix_Debitor + Personenkonto_Herkunft;
                                    }
                                    else
                                    {
                                        Personenkonto_Herkunft = faktoren.Praefix_Kreditor + Personenkonto_Herkunft;
                                    }
                                }
                            }
                        }

                        // SortNumber ist Pflichtfeld in der Umsätze-Tabelle
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaction No", out output))
                        {
                            buchung.SortNumber = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Type", out output))
                        {
                            buchung.BU_FREIESFELD12 = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("G/L Account No", out output))
                        {
                            buchung.AltKonto = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            // The number is normalised before the skip check, so "02120" and
                            // "2120" are checked alike.
                            if (Double.TryParse(buchung.AltKonto, out double number))
                            {
                                buchung.AltKonto = number.ToString();
                            }

                            // Übernahme 2120 Saldenvortrag 
                            bool SkipKonto = false;
                            if (Double.TryParse(buchung.AltKonto, out number))
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (SkipKonto)
                            {
                                // Saldenvortrag wird auf das Personenkonto der Herkunft gebucht
                                if (string.IsNullOrEmpty(Personenkonto_Herkunft))
                                {
                                    // An opening-balance line with no person account of origin is
                                    // dropped.
                                    current = sr.ReadLine();
                                    continue;
                                }

                                // The old account is replaced by the prefixed person account, so
                                // the entry is booked there instead of on the skip-flagged ledger
                                // account.
                                buchung.AltKonto = Personenkonto_Herkunft;
                            }

                            // Ermitteln_Konto works out the new account from faktoren, the old
                            // chart and unterkonto, and can mark the entry as rejected.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                current = sr.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // Belegdatum = Document Date
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Date", out output))
                        {
                            buchung.BELEGDATUM = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime number))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            string Tag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (Tag.Length == 2)
                            {
                                Tag = "0" + Tag;
                            }

                            string Monat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (Monat.Length == 2)
                            {
                                Monat = "0" + Monat;
                            }

                            string Jahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                            buchung.BELEGDATUM = Tag + Monat + Jahr;

                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }

                        // Belegnr = nummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document No", out output))
                        {
                            // A ";" left inside a quoted document number becomes "-", so no stored
                            // field carries the delimiter.
                            buchung.BELEGNR = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("External Document No", out output))
                        {
                            buchung.BELEGNR2 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // In this reader, the second document number is always overwritten by the
                        // transaction number.
                        buchung.BELEGNR2 = buchung.SortNumber;

                        // Description
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Description", out output))
                        {
                            buchung.BUCHUNGSTEXT = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Bal. Account No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account No", out output))
                        {
                            // Here both "DIVERSE" and an empty contra account become "0"; the 9090
                            // readers use the clearing account from faktoren for an empty one
                            // instead.
                            buchung.AltGegenkonto = dataLines[output].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                buchung.AltGegenkonto = "0";
                            }

                            // The contra prefix depends on the balance account type in
                            // BU_FREIESFELD13, not on Source Type; other types, such as a ledger
                            // account, get no prefix.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                // Personenkonten angestellt
                                if (buchung.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                }
                                else
                                {
                                    if (buchung.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                    {
                                        buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                                    }
                                }
                            }

                            if (Double.TryParse(buchung.AltGegenkonto, out double number))
                            {
                                buchung.AltGegenkonto = number.ToString();
                            }

                            // Ermitteln_Gegenkonto converts the contra account the same way and
                            // can mark the entry as rejected.
                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                // For a rejected contra account, the contra numbers are copied
                                // into AltKonto and KONTO, so the notice list shows the number
                                // that failed.
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("System-Created Entry", out output))
                        {
                            buchung.BU_FREIESFELD11 = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Debit Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Debit Amount", out output))
                        {
                            // A missing amount column leaves BetragSoll or BetragHaben at its
                            // default value.
                            buchung.BetragSoll = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Credit Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Credit Amount", out output))
                        {
                            buchung.BetragHaben = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Amount", out output))
                        {
                            buchung.BETRAG = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }
                        else
                        {
                            // Without "Amount" the signed amount is debit minus credit rounded to
                            // cents: 100 and 0 give 100, while 0 and 40.5 give -40.5.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        // Saldovortragsbuchungen
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            // Posting key "7" marks an entry where either side is the
                            // opening-balance account for ledger, customers or vendors, and its
                            // amount is copied to BetragSaldovortrag. KONTO and GEGENKONTO must
                            // both parse as Int64 for these tests, or the row error dialog
                            // follows.
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                        {
                            if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                            {
                                buchung.BUCHUNGSSL = "7";
                                buchung.BetragSaldovortrag = buchung.BETRAG;
                            }
                            else
                            {
                                if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                                {
                                    buchung.BUCHUNGSSL = "7";
                                    buchung.BetragSaldovortrag = buchung.BETRAG;
                                }
                                else
                                {
                                    // Every other entry gets the regular posting key "4".
                                    buchung.BUCHUNGSSL = "4";
                                }
                            }
                        }

                        // Adding the posting date makes the sort key unique across transactions
                        // that reuse a number in different dates.
                        buchung.SortNumber = buchung.SortNumber + "_" + buchung.BUCHUNGSDATUMTAG;

                        // Entries are only collected here; they are processed together after the
                        // file is closed.
                        liste_Buchungen_Einzeln.Add(buchung);
                    }
                    catch (Exception ex)
                    {
                        // OK skips this line; any other answer returns at once, so the entries
                        // collected so far are not handed on.
                        if (buchung.ErrorResult(ex, n).ToString() == "OK")
                        {
                            current = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    current = sr.ReadLine();
                }

            }
            finally
            {
                if (sr != null)
                    ((IDisposable)sr).Dispose();
            }

            // Runs after the reader is disposed, and only when the loop reached the end of the
            // file or a blank line.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(liste_Buchungen_Einzeln, faktoren);
        }

        /// <summary>
        /// Reads customer ledger entries line by line into ListeBuchung. Reading stops at the first
        /// empty line, not only at the end of the file.
        /// </summary>
        private void Buchungen_Debitoren_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");

            int n = 0;
            // Opened with the class-wide encoding, the same one used for the master files.
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string current;
                current = sr.ReadLine();

                while (!string.IsNullOrEmpty(current))
                {
                    // n counts every line read, header and skipped lines included, so ErrorResult
                    // reports the line's position in the file.
                    n++;
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    string[] dataLines;

                    #region Trennung der String/Int-Felder
                    // The line is parsed with quote handling first. A line with stray quotes makes
                    // that throw, and it is parsed again treating quotes as plain text.
                    try
                    {

                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = true;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = false;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }


                    #endregion

                    try
                    {
                        // Every entry carries the new client number before any field decides
                        // whether it is kept.
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Rows whose balance account type is "anlage" are not imported.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Bal Account Type", out int output))
                        {
                            buchung.BU_FREIESFELD13 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Posting Date", out output))
                        {
                            buchung.BUCHUNGSDATUMTAG = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren); // Pruefung

                            // The posting date is parsed with the current culture. The header line
                            // and any unparsable date are skipped here.
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime number))
                            {

                                // The day is not zero-padded, unlike the document date, so the 5
                                // March 2023 gives "5.03.2023".
                                string Tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string Monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (Monat.Length == 2)
                                {
                                    Monat = "0" + Monat;
                                }
                                string Jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = Tag + Monat + Jahr;

                                // The fiscal-year month and the calendar month and year all derive
                                // from the rebuilt posting date.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }


                        // Without "Transaction No" every line is skipped.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Transaction No", out output))
                        {
                            buchung.SortNumber = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        #region 

                        // Customer No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Customer No", out output))
                        {
                            // The customer number gets the same prefix as in the customer master.
                            // KONTO is set only when it is numeric.
                            buchung.AltKonto = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // An empty customer number drops the line.
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            // The prefix matches the one the customer master adds, so an entry and
                            // its master record share the account number.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                buchung.AltKonto = faktoren.Praefix_Debitor + buchung.AltKonto;
                            }

                            // A non-numeric customer number leaves KONTO at its default; the entry
                            // is still added if the later steps do not throw.
                            if (Double.TryParse(buchung.AltKonto, out double number))
                            {
                                buchung.AltKonto = number.ToString();
                                buchung.KONTO = buchung.AltKonto;
                            }
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // Belegdatum = Document Date
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Document Date", out output))
                        {
                            buchung.BELEGDATUM = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime number))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            // The document date is rebuilt as dd.MM.yyyy, for example 5 March 2023
                            // gives "05.03.2023".
                            string Tag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (Tag.Length == 2)
                            {
                                Tag = "0" + Tag;
                            }

                            string Monat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (Monat.Length == 2)
                            {
                                Monat = "0" + Monat;
                            }

                            string Jahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                            buchung.BELEGDATUM = Tag + Monat + Jahr;

                            // The check receives the rebuilt document date as a DateTime.
                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }

                        // Belegnr = nummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Document No", out output))
                        {
                            // A ";" left inside a quoted field becomes "-", as in the other text
                            // fields.
                            buchung.BELEGNR = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Description
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Description", out output))
                        {
                            buchung.BUCHUNGSTEXT = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Bal. Account No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Bal Account No", out output))
                        {
                            // "DIVERSE" becomes "0" so that the contra account stays numeric. An
                            // empty contra account falls back to the clearing account from
                            // faktoren.
                            buchung.BU_FREIESFELD1 = dataLines[output].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // BU_FREIESFELD1 keeps the contra account as read, with "DIVERSE"
                            // already turned into "0"; with the fallback below it holds the
                            // clearing account number as well.
                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;

                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                // The clearing account is turned into text so that it goes through
                                // the same Int64 conversion as a contra account read from the
                                // file.
                                buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            }
                        }

                        // Debit Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Debit Amount (LCY)", out output))
                        {
                            // Amounts are parsed with de-DE, so "1.234,56" becomes 1234.56.
                            buchung.BetragSoll = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Credit Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Credit Amount (LCY)", out output))
                        {
                            buchung.BetragHaben = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Amount (LCY)", out output))
                        {

                            //  Die Debit Amount oder den "Betrag €" geteilt durch "Betrag Haben €".Ist der "Betrag €" oder "Debit Amount" positiv,
                            //  dann ist es ein Soll- sonst ein Habenbetrag.Bitte in die Datei mit aufnehmen da so Umbuchungen wie zb. 0900
                            buchung.BETRAG  = Convert.ToDouble((dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), culture);

                        }
                        else
                        {
                            // Without "Amount (LCY)" the signed amount is debit minus credit
                            // rounded to cents: 0 and 75.2 give -75.2.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        // Customer entries always get posting key "4"; this reader has no
                        // opening-balance check.
                        buchung.BUCHUNGSSL = "4";

                        // Zero amounts are not imported.
                        if (buchung.BETRAG == 0)
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // The contra account must parse as Int64, so a text value throws and goes
                        // to the row error dialog.
                        buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);
                        // Entries are appended to the shared ListeBuchung in file order.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);


                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // OK skips this line, and any other answer stops reading the file. The
                        // reader is still disposed in finally.
                        if (buchung.ErrorResult(ex, n).ToString() == "OK")
                        {
                            current = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    current = sr.ReadLine();
                }



            }
            finally
            {
                if (sr != null)
                    ((IDisposable)sr).Dispose();
            }
        }

        /// <summary>
        /// Reads vendor ledger entries. This mirrors the customer ledger reader, using "Vendor No"
        /// and Dict_Buchungen_Kreditoren.
        /// </summary>
        private void Buchungen_Kreditoren_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");

            int n = 0;
            // The reader is disposed in the finally block, also after an early return from the
            // error dialog.
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string current;
                current = sr.ReadLine();

                while (!string.IsNullOrEmpty(current))
                {
                    n++;
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    string[] dataLines;

                    #region Trennung der Textfelder
                    try
                    {

                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = true;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = false;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }


                    #endregion

                    try
                    {

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // As for customer entries, balance account type "anlage" drops the line.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Bal Account Type", out int output))
                        {
                            buchung.BU_FREIESFELD13 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Posting Date", out output))
                        {
                            buchung.BUCHUNGSDATUMTAG = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren); // Pruefung

                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime number))
                            {

                                string Tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string Monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (Monat.Length == 2)
                                {
                                    Monat = "0" + Monat;
                                }
                                string Jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = Tag + Monat + Jahr;

                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        // Transaction No is required; if index.xml lacks it, no vendor ledger line
                        // is imported.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Transaction No", out output))
                        {
                            buchung.SortNumber = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }



                        #region 

                        // Vendor No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Vendor No", out output))
                        {
                            buchung.AltKonto = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // An empty vendor number drops the line.
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                // With prefixing on, vendor numbers get the same prefix as in the
                                // vendor master, so an entry and its master record share the
                                // account number.
                                buchung.AltKonto = faktoren.Praefix_Kreditor + buchung.AltKonto;
                            }

                            if (Double.TryParse(buchung.AltKonto, out double number))
                            {
                                buchung.AltKonto = number.ToString();
                                buchung.KONTO = buchung.AltKonto;
                            }
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // Belegdatum = Document Date
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Document Date", out output))
                        {
                            buchung.BELEGDATUM = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime number))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            string Tag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (Tag.Length == 2)
                            {
                                Tag = "0" + Tag;
                            }

                            string Monat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (Monat.Length == 2)
                            {
                                Monat = "0" + Monat;
                            }

                            string Jahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                            buchung.BELEGDATUM = Tag + Monat + Jahr;

                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                        }

                        // Belegnr = nummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Document No", out output))
                        {
                            buchung.BELEGNR = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Description
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Description", out output))
                        {
                            buchung.BUCHUNGSTEXT = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Bal. Account No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Bal Account No", out output))
                        {
                            buchung.BU_FREIESFELD1 = dataLines[output].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;

                            // An empty contra account falls back to the clearing account from
                            // faktoren.
                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            }
                        }


                        // Debit Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Debit Amount (LCY)", out output))
                        {
                            // Debit and credit are parsed with de-DE and kept unrounded.
                            buchung.BetragSoll = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Credit Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Credit Amount (LCY)", out output))
                        {
                            buchung.BetragHaben = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Amount (LCY)
                        if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Amount (LCY)", out output))
                        {
                            //  Die Debit Amount oder den "Betrag €" geteilt durch "Betrag Haben €".Ist der "Betrag €" oder "Debit Amount" positiv,
                            //  dann ist es ein Soll- sonst ein Habenbetrag.Bitte in die Datei mit aufnehmen da so Umbuchungen wie zb. 0900

                            buchung.BETRAG = Convert.ToDouble((dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), culture);

                        }
                        else
                        {
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        buchung.BUCHUNGSSL = "4";

                        // Zero amounts are dropped, including a fallback amount where debit equals
                        // credit.
                        if (buchung.BETRAG == 0)
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // The contra account must parse as Int64.
                        buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // OK skips the line; any other answer ends the vendor ledger import, while
                        // entries already in ListeBuchung stay.
                        if (buchung.ErrorResult(ex, n).ToString() == "OK")
                        {
                            current = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    current = sr.ReadLine();
                }



            }
            finally
            {
                if (sr != null)
                    ((IDisposable)sr).Dispose();
            }
        }

        /// <summary>
        /// Reads G/L entries into ListeBuchung. Lines with skip-flagged accounts, rejected
        /// accounts, zero amounts or unparsable dates are left out.
        /// </summary>
        private void Buchungen_Sachkonten_9090(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");

            int n = 0;
            StreamReader sr = new StreamReader(path, encoding);
            try
            {
                string current;
                current = sr.ReadLine();

                // As in the other line readers, a blank line ends reading.
                while (!string.IsNullOrEmpty(current))
                {
                    n++;
                    Buchung buchung = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    string[] dataLines;

                    #region Trennung der Textfelder
                    try
                    {

                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = true;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strReader = new StringReader(current))
                        {
                            using (Microsoft.VisualBasic.FileIO.TextFieldParser mstext = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader))
                            {
                                mstext.Delimiters = new string[] { ";" };
                                mstext.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                mstext.HasFieldsEnclosedInQuotes = false;
                                dataLines = mstext.ReadFields();
                            }

                        }
                    }


                    #endregion

                    try
                    {

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account Type", out int output))
                        {
                            buchung.BU_FREIESFELD13 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Posting Date", out output))
                        {
                            buchung.BUCHUNGSDATUMTAG = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // The raw posting date goes to BuchungsDatumTag_Pruefung before a
                            // header or an unparsable date drops the line.
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren); // Pruefung

                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime number))
                            {

                                string Tag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string Monat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (Monat.Length == 2)
                                {
                                    Monat = "0" + Monat;
                                }
                                string Jahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = Tag + Monat + Jahr;

                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                current = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Source Type", out output))
                        {
                            buchung.Herkunftskz = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // SortNumber ist Pflichtfeld in der Umsätze-Tabelle
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaction No", out output))
                        {
                            buchung.SortNumber = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("G/L Account No", out output))
                        {
                            buchung.AltKonto = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // An entry without a G/L account number is dropped.
                            if (string.IsNullOrEmpty(buchung.AltKonto))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            if (Double.TryParse(buchung.AltKonto, out double number))
                            {
                                buchung.AltKonto = number.ToString();

                            }

                            // Übernahme 2120 Saldenvortrag 
                            bool SkipKonto = false;
                            // Numeric numbers are checked in their Int64 form, so "02120" is
                            // tested as "2120"; non-numeric ones go in as read.
                            if (Double.TryParse(buchung.AltKonto, out number))
                            {

                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                SkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // Entries on accounts flagged by SkipKonto_Check are dropped entirely.
                            if (SkipKonto)
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            // Ermitteln_Konto can reject the account. The entry is then listed for
                            // the user instead of being imported.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                current = sr.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // Belegdatum = Document Date
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document Date", out output))
                        {
                            // A Document Date that does not parse drops the line, while a missing
                            // column leaves BELEGDATUM unset.
                            buchung.BELEGDATUM = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (!DateTime.TryParse(buchung.BELEGDATUM, out DateTime number))
                            {
                                current = sr.ReadLine();
                                continue;
                            }

                            string Tag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                            if (Tag.Length == 2)
                            {
                                Tag = "0" + Tag;
                            }

                            string Monat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                            if (Monat.Length == 2)
                            {
                                Monat = "0" + Monat;
                            }

                            string Jahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                            buchung.BELEGDATUM = Tag + Monat + Jahr;

                            buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        }

                        // Belegnr = nummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Document No", out output))
                        {
                            buchung.BELEGNR = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("External Document No", out output))
                        {
                            // The external document number is kept as the second document number
                            // when that column exists.
                            buchung.BELEGNR2 = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Description
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Description", out output))
                        {
                            buchung.BUCHUNGSTEXT = dataLines[output].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Bal. Account No
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Bal Account No", out output))
                        {
                            buchung.BU_FREIESFELD1 = dataLines[output].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            buchung.AltGegenkonto = buchung.BU_FREIESFELD1;

                            if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                // An empty contra account falls back to the clearing account;
                                // Buchungen_Sachkonten_Only_Bsl4 uses "0" in that case instead.
                                buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                            }
                        }

                        // System-Created Entry is kept as read in BU_FREIESFELD11.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("System-Created Entry", out output))
                        {
                            buchung.BU_FREIESFELD11 = dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Debit Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Debit Amount", out output))
                        {
                            // Amounts are parsed with de-DE and not rounded; only the fallback
                            // from debit and credit is rounded to two places.
                            buchung.BetragSoll = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Credit Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Credit Amount", out output))
                        {
                            buchung.BetragHaben = Convert.ToDouble(dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), culture);
                        }

                        // Amount
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Amount", out output))
                        {
                            //  Die Debit Amount oder den "Betrag €" geteilt durch "Betrag Haben €".Ist der "Betrag €" oder "Debit Amount" positiv,
                            //  dann ist es ein Soll- sonst ein Habenbetrag.Bitte in die Datei mit aufnehmen da so Umbuchungen wie zb. 0900

                            buchung.BETRAG = Convert.ToDouble((dataLines[output].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), culture);
                        }
                        else
                        {
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
                        }

                        // Every G/L entry read here gets posting key "4".
                        buchung.BUCHUNGSSL = "4";

                        // Zero amounts are dropped here as in the person ledger readers.
                        if (buchung.BETRAG == 0)
                        {
                            current = sr.ReadLine();
                            continue;
                        }

                        // The contra account must parse as Int64. Text left in "Bal Account No"
                        // throws and goes to the row error dialog.
                        buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    }
                    catch (Exception ex)
                    {
                        // OK skips this line; any other answer ends the G/L import, and entries
                        // already added stay in ListeBuchung.
                        if (buchung.ErrorResult(ex, n).ToString() == "OK")
                        {
                            current = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    current = sr.ReadLine();
                }



            }
            finally
            {
                if (sr != null)
                    ((IDisposable)sr).Dispose();
            }
        }

        #endregion
    }
}
