/*
 * Reads a bookkeeping export made of an index.xml and semicolon-separated CSV files into client
 * master data and converted account and booking lists. MandantenstammAusWirtschaftsjahr fills one
 * client model from the source folder: name, location, fiscal-year range, two special accounts and
 * personal account number lengths. DatenEinlesen then picks one file per selected kind under
 * Path_Import, seeds the old chart's skip accounts, and calls the address, customer, supplier,
 * general-ledger and booking readers in that order. The order matters because customers and
 * suppliers look up Dict_Adressen, which only the address reader fills. Each reader passes bad
 * rows to ErrorResult and stops its file unless the answer is OK.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Kontenkonvertierung
    /// </summary>
    internal class MyFactory : IThirdPartyProvider
    {
        #region used controls

        /// <summary>
        /// Fixed label returned through the interface. In this region only Automatically,
        /// cbx_Aufbereitung_Enabled and Buchungskreisverwaltung can be set by the caller; nothing
        /// in this class reads them back, and every other property returns a constant.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }

        public bool Automatically
        {
            get;
            set;
        }

        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        }

        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }

        public bool Controlling_Verwaltung
        {
            get
            {
                return false;
            }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The enabled and checked pairs turn on customers, suppliers, general ledger and bookings.
        /// Mandant is checked but not enabled. Asset, open-item and balance lists are neither
        /// enabled nor checked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Buchungen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Mandant_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_OpListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Prefix replacement is enabled and checked while prepending is disabled and unchecked.
        /// The numeric prefixes returned below are 1 for customers and 7 for suppliers.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return false;
            }
        }

        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 1;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 7;
            }
        }

        /// <summary>
        /// Wird verwendet, um die verschiedenen verwendeten Klassennamen zu übertragen.
        /// </summary>
        public string NameDerKlasse
        {
            // ToString is not overridden in this class, so it returns the full type name. Callers
            // keep only the part after the last dot, MyFactory, which matches the single entry in
            // EmbeddedProvider.
            get
            {
                return this.ToString();
            }
        }

        #endregion used controls

        /// <summary>
        /// DataSupplier.csv/index.xml
        ///     Setzt sich aus der ersten Zahl (Mandantennummer) und der zweiten Zahl (Mandantenname) zusammen
        /// booking.csv
        ///     columns = ["Logical Id", "Wirtschaftsjahr", "Ist Statistik", "Buchungsnummer", "Betrag S", "Betrag H", "Umsatzsteuer", "Buchungsdatum", "Belegdatum", "Buchungstext", "Belegfeldinhalt", "Konto", "GkOpIdErgänzung", "Kontenart", "Kontenartzusatz", "Satzart", "ImpersonalAccountLogicalId"]
        /// booking2.csv
        ///     columns = ["Logical Id", "Wirtschaftsjahr", "Ist Statistik", "Buchungsnummer", "Betrag S", "Betrag H", "Umsatzsteuer", "Buchungsdatum", "Belegdatum", "Buchungstext", "Belegfeldinhalt", "Konto", "GkOpIdErgänzung", "Kontenart", "Kontenartzusatz", "Satzart", "ImpersonalAccountLogicalId"]
        /// booking3.csv
        ///     columns = ["Logical Id", "Wirtschaftsjahr", "Ist Statistik", "Buchungsnummer", "Betrag S", "Betrag H", "Umsatzsteuer", "Buchungsdatum", "Belegdatum", "Buchungstext", "Belegfeldinhalt", "Konto", "GkOpIdErgänzung", "Kontenart", "Kontenartzusatz", "Satzart", "ImpersonalAccountLogicalId"]
        /// customers.csv
        ///     columns = ["Logical Id", "Owner", "Flags", "Kontenbezeichnung", "Anrede", "Adressart", "Adresse Kg", "Adresse Name", "Adresse Name 2", "Adresse Strasse", "Adresse Land", "Adresse Plz", "Adresse Ort", "Adresse Ansprechpartner", "Adresse Telefon", "Adresse Telefax", "Adresse Telex", "Adresse EMail", "Adresse Zusatz", "Bundesland", "Bundestaat", "Bankverbindung Iban", "Bankverbindung Bic", "Bankverbindung Bankschluessel", "Bankverbindung Kontonummer", "Bankverbindung Bankname", "Bankverbindung Bankort", "Bankverbindung Bankland", "Bankverbindung Bundesstaat", "Bankverbindung Bundesland", "Bankverbindung Besitzer", "Bankverbindung Waehrung", "Info Einheiten Von Bis", "Geostandort Breitengrad", "Geostandort Laengengrad", "Steuerdaten Steuernummer", "Steuerdaten UstId", "Steuerdaten Finanzamt", "Steuerdaten Befreiung"]
        /// suppliers.csv
        ///     columns = ["Logical Id", "Owner", "Flags", "Kontenbezeichnung", "Anrede", "Adressart", "Adresse Kg", "Adresse Name", "Adresse Name 2", "Adresse Strasse", "Adresse Land", "Adresse Plz", "Adresse Ort", "Adresse Ansprechpartner", "Adresse Telefon", "Adresse Telefax", "Adresse Telex", "Adresse EMail", "Adresse Zusatz", "Bundesland", "Bundestaat", "Bankverbindung Iban", "Bankverbindung Bic", "Bankverbindung Bankschluessel", "Bankverbindung Kontonummer", "Bankverbindung Bankname", "Bankverbindung Bankort", "Bankverbindung Bankland", "Bankverbindung Bundesstaat", "Bankverbindung Bundesland", "Bankverbindung Besitzer", "Bankverbindung Waehrung", "Info Einheiten Von Bis", "Geostandort Breitengrad", "Geostandort Laengengrad", "Steuerdaten Steuernummer", "Steuerdaten UstId", "Steuerdaten Finanzamt", "Steuerdaten Befreiung"]
        /// impersonalaccounts.csv
        ///     columns = ["", "LogicalId", "Kontonummer", "Bezeichnung", "Flags", "Unterkontostufen", "Kontenart", "Kontoart", "Steuerschluessel", "Rechnungspositionsschluessel", "Kostenartenschluessel", "Ist KLR-Konto", "Keine Buchung", "Verrechnungskonto", "Manuelle Verrechnung", "Kontonummernpräfix", "AccountNumberLength", "StaffelZinstabelleId", "GkOpIdErgänzung", "Unterkonto Saldovortraege"]
        /// assets.csv
        ///     columns = [Kontonummer,Bezeichnung,Afa-Art,Erwerbsdatum,Nutzungsdauer,Kostenstelle,Anschaffungsbetrag,Restwert,Zugangswert,Abschreibung,AfA-Betrag,Sammelposten,Errichtung von Betriebsgebaeuden]
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // All three names are lowercased here and the file names are lowercased before
            // comparison, so matching ignores case.
            string FileNameDtbBooking = "booking.csv".ToLower();
            string FileNameDtbPersonalAccount = "impersonalaccount.csv".ToLower();
            string FileIndexXml = "index.xml".ToLower();

            bool result1 = false;

            bool result2 = false;

            bool result3 = false;

            // The booking and impersonal-account names match anywhere inside a file name, so a
            // prefixed name such as dtb_booking.csv counts. index.xml must be the whole file name.
            foreach (string file in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(file);
                if (fi.Name.ToLower().Contains(FileNameDtbBooking))
                {
                    result1 = true;
                }
                if (fi.Name.ToLower().Contains(FileNameDtbPersonalAccount))
                {
                    result2 = true;
                }
                if (fi.Name.ToLower().Equals(FileIndexXml))
                {
                    result3 = true;
                }
            }

            // True only when all three kinds were seen at least once. The same file may satisfy
            // more than one flag if its name contains both texts.
            return result1 && result2 && result3;
        }

        /// <summary>
        /// Aufzählung der embedded Provider
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // The single entry matches the last dot-separated segment of NameDerKlasse, which
            // MandantenstammAusWirtschaftsjahr also stores as Provider.
            List<string> list = new List<string>
            {
                { "MyFactory" }
            };

            return list;
        }

        public bool SetControls(string ProviderName)
        {
            bool result = false;

            List<string> liste = EmbeddedProvider();

            // Case-sensitive exact comparison against the list. Any other name, including null,
            // leaves the result false.
            foreach (string item in liste)
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Every exit path adds the same single model to the list before returning, so callers
            // always get exactly one entry. An empty Mandantennummer marks the early failure
            // exits.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liste_mandantenstamm = new List<Mandantenstamm>();
            List<string> AnzahlWirtschaftsjahre = new List<string>();

            FileInfo fileInfoFiles = default;

            Mandantenstamm model = new Mandantenstamm();

            List<string> UebergabeTabelle = new List<string>();
            List<string> ReadAllLInesFile = new List<string>();
            // The customer and supplier number lengths are kept separately and also combined in
            // ALLLineLengthPersonen. All three lists are handed to Personen_Laengen after both
            // files are read.
            List<int> ALLLineLengthCustomers = new List<int>();
            List<int> ALLLineLengthSuppliers = new List<int>();
            List<int> ALLLineLengthPersonen = new List<int>();

            ////Eingabedateien überprüfen
            if (ErkennungArt == "manuell")
            {
                // Only manual detection checks the input files here. Automatic detection treats
                // them as already checked and sets Result directly.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, model);
            }
            else
            {
                model.Result = true;
            }

            // After a failed check, an OK answer from ErrorResult returns at once with an empty
            // Mandantennummer. Any other answer skips the whole else branch, and the model is
            // still added and returned at the end.
            if (!model.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    model.Mandantennummer = string.Empty;

                    liste_mandantenstamm.Add(model);

                    return liste_mandantenstamm;
                }
                else
                {
                }
            }
            else
            {
                //Prüfung der im Source-Ordner enthaltenen Jahre
                AnzahlWirtschaftsjahre = Directory.EnumerateFiles(PathZeitraum, "index_xml*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // More than one index_xml*.txt anywhere below the folder counts as several fiscal
                // years. The model gets the count through Error_AnzahlJahre_Result and is returned
                // with Result false and an empty Mandantennummer.
                if (AnzahlWirtschaftsjahre.Count > 1)
                {
                    model.Error_AnzahlJahre_Result(AnzahlWirtschaftsjahre.Count, this.NameDerKlasse.Split('.').Last());

                    AnzahlWirtschaftsjahre.Clear();

                    model.Mandantennummer = string.Empty;

                    model.Result = false;

                    liste_mandantenstamm.Add(model);

                    return liste_mandantenstamm;
                }

                //Infos zur Erkennung
                foreach (string item in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                {
                    // Every index.xml below the folder is read in turn. When there are several,
                    // the last file enumerated, and within it the last DataSupplier element,
                    // decides name, location and PathOriginalFibu.
                    fileInfoFiles = new FileInfo(item);

                    string dirWj = fileInfoFiles.Directory.Name;

                    List<string> liste_infoNeu = new List<string>();

                    XmlDocument doc = new XmlDocument();

                    doc.Load(fileInfoFiles.FullName);

                    var _xmlNodes = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                    for (int i = 0; i < _xmlNodes.Count; i++)
                    {
                        // Removing every slash turns closing tags into opening tags, so each tag
                        // name appears twice in the text the split below sees. Slashes inside the
                        // values are removed as well.
                        liste_infoNeu.Add(_xmlNodes[i].InnerXml.Replace("/", ""));
                    }

                    for (int i = 0; i < liste_infoNeu.Count; i++)
                    {
                        // For the inner XML <Name>A<Name><Location>B<Location><Comment>C<Comment>
                        // the split gives empty, A, empty, B, empty, C, empty. Index 1 is
                        // therefore the name and index 3 the location. An element with too few
                        // tags throws an IndexOutOfRangeException, and this loop has no try, so it
                        // leaves the method.
                        string[] trenner = { "<Name>", "<Location>", "<Comment>" };
                        string[] teileneu = liste_infoNeu[i].Split(trenner, StringSplitOptions.None);

                        // The escaped ampersand becomes the word und. The same text serves as both
                        // Name1 and Kurzbezeichnung.
                        string Name1 = teileneu[1].Replace("&amp;", "und");
                        string Ort = teileneu[3];

                        model.Name1 = Name1;
                        model.Kurzbezeichnung = Name1;
                        model.Ort = Ort;
                        model.PathOriginalFibu = fileInfoFiles.DirectoryName;
                        model.Provider = this.NameDerKlasse.Split('.').Last();
                        model.Result = true;
                    }
                }

                try
                {
                    //Infos zum Wirtschaftsjahr
                    foreach (string item in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        // Second pass over the index files, this time for the fiscal-year range.
                        // Any exception that escapes this loop is shown in the message box below,
                        // and the remaining steps still run.
                        List<string> FilesList = new List<string>();

                        fileInfoFiles = new FileInfo(item);

                        model.PathOriginalFibu = fileInfoFiles.DirectoryName;

                        XmlDocument doc = new XmlDocument();

                        try
                        {
                            doc.Load(fileInfoFiles.FullName);

                            // URL texts are collected and sorted alphabetically. The first sorted
                            // table whose Validity holds a From and a To therefore decides the
                            // fiscal year. If loading or reading fails, the list stays empty.
                            var _xmlNodes = doc.DocumentElement.GetElementsByTagName("URL");

                            for (int i = 0; i <= _xmlNodes.Count - 1; i++)
                            {
                                FilesList.Add(_xmlNodes[i].InnerXml);
                            }

                            //Alphabetisch Sortieren
                            FilesList = FilesList.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {
                        }

                        //<Validity>
                        //    <TimeRange>
                        //        <From>01/01/2021</From>
                        //        <To>31/12/2021</To>
                        //    </TimeRange>
                        //</Validity>
                        Zeitraum ze = new Zeitraum();
                        List<Zeitraum> Zex = new List<Zeitraum>();
                        XmlDocument docx = new XmlDocument();
                        docx.Load(fileInfoFiles.FullName);
                        // Each sorted URL is compared with the URL child of every Media/Table
                        // node. A table without a URL child throws, and the surrounding catch ends
                        // the search for this file.
                        XmlNodeList _xmlNodesx = docx.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int i = 0; i < FilesList.Count; i++)
                            {
                                foreach (XmlNode item1 in _xmlNodesx)
                                {
                                    if ((item1.SelectSingleNode("URL").InnerText ?? "") == (FilesList[i] ?? ""))

                                    {
                                        var val = item1.SelectSingleNode("Validity");
                                        if (val != null)
                                        {
                                            try
                                            {
                                                // Only one child of Validity is used. A child
                                                // missing From or To throws and is passed over by
                                                // continue, and break stops after the first complete
                                                // range is added.
                                                foreach (XmlNode item2 in val.ChildNodes)
                                                {
                                                    ze = new Zeitraum();

                                                    ze.Datei = FilesList[i];

                                                    try
                                                    {
                                                        ze.Anfang = item2.SelectSingleNode("From").InnerText;
                                                        ze.Ende = item2.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    Zex.Add(ze);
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

                        //Datum WJ-Beginn + WJ-Ende
                        List<string> tupl = new List<string>();
                        // Only the first range collected for this index file is used; each later
                        // index file overwrites the fiscal-year fields again.
                        if (Zex.Count > 0)
                        {
                            foreach (var item1 in Zex)
                            {
                                tupl.Add(item1.Anfang + ";" + item1.Ende);
                                break;
                            }
                            string[] WjTeilBeginnEnde = tupl[0].Split(';');

                            // The begin date is tried against these layouts with de-DE culture. On
                            // success, day, month and year are cut from fixed positions 0, 3 and 6
                            // of both dates, so both must be written as two-digit day, separator,
                            // two-digit month, separator, four-digit year. The end date has no
                            // parse check of its own.
                            string[] dateformats = { "dd/MM/yyyy", "dd'/'MM'/'yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };

                            DateTime result;
                            if (DateTime.TryParseExact(WjTeilBeginnEnde[0], dateformats, new CultureInfo("de-DE"), DateTimeStyles.None, out result))
                            {
                                model.WjBeginn = WjTeilBeginnEnde[0];
                                model.WjBeginnTag = WjTeilBeginnEnde[0].Substring(0, 2);
                                model.WjBeginnMonat = WjTeilBeginnEnde[0].Substring(3, 2);
                                model.WjBeginnJahr = WjTeilBeginnEnde[0].Substring(6, 4);
                                model.Jahr = model.WjBeginnJahr;
                                model.WjEnde = WjTeilBeginnEnde[1];
                                model.WjEndeTag = WjTeilBeginnEnde[1].Substring(0, 2);
                                model.WjEndeMonat = WjTeilBeginnEnde[1].Substring(3, 2);
                                model.WjEndeJahr = WjTeilBeginnEnde[1].Substring(6, 4);
                            }
                            else
                            {
                                //Wirtschaftsjahr Beginn
                                model.WjBeginnTag = WjTeilBeginnEnde[0].Substring(6, 2);
                                // Fallback when the begin date does not parse: both dates are read
                                // as eight-digit yyyyMMdd text. The year comes from positions 0-3,
                                // the month from 4-5 and the day from 6-7, rebuilt as dd.MM.yyyy.
                                // Shorter text throws into the message-box catch.
                                model.WjBeginnMonat = WjTeilBeginnEnde[0].Substring(4, 2);
                                model.WjBeginnJahr = WjTeilBeginnEnde[0].Substring(0, 4);
                                model.Jahr = model.WjBeginnJahr;
                                model.WjBeginn = model.WjBeginnTag + "." + model.WjBeginnMonat + "." + model.WjBeginnJahr;

                                //Wirtschaftsjahr Ende
                                model.WjEndeTag = WjTeilBeginnEnde[1].Substring(6, 2);
                                model.WjEndeMonat = WjTeilBeginnEnde[1].Substring(4, 2);
                                model.WjEndeJahr = WjTeilBeginnEnde[1].Substring(0, 4);
                                model.WjEnde = model.WjEndeTag + "." + model.WjEndeMonat + "." + model.WjEndeJahr;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Reports the failure and carries on, so the model may keep fiscal-year fields
                    // from an earlier index file or none at all.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try
                {
                    //Kontenrahmen
                    List<string> FilesListEventData = new List<string>();
                    List<string> FilesDatasupplier = new List<string>();
                    string KontoKassen = string.Empty;
                    string KontoReserve1 = string.Empty;
                    string KontoEROeffnung = string.Empty;
                    string KontoGezeichnetesKapital = string.Empty;
                    string KontoWaehrung = string.Empty;
                    string KontoVerrechnung = string.Empty;

                    // Only the first impersonalaccount.csv found is read, and its first line is
                    // skipped as a header. Fields are split on plain semicolons and quotes are
                    // stripped afterwards.
                    FilesListEventData = Directory.EnumerateFiles(PathZeitraum, "impersonalaccount.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (FilesListEventData.Count > 0)
                    {
                        FilesDatasupplier = File.ReadAllLines(FilesListEventData[0], encoding).ToList();
                        for (int i = 1; i < FilesDatasupplier.Count; i++)
                        {
                            // Tests the third field after quote removal and lowercasing. The
                            // second field of the first match becomes KontoKassen, passed through
                            // Int64 so leading zeros disappear; for example 0001000 becomes 1000.
                            if (FilesDatasupplier[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                KontoKassen = FilesDatasupplier[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                                KontoKassen = Convert.ToString(Convert.ToInt64(KontoKassen));

                                break;
                            }
                        }

                        for (int i = 1; i < FilesDatasupplier.Count; i++)
                        {
                            // Same search for the first row whose third field starts with
                            // edv-software; its second field, normalized the same way, becomes
                            // KontoVerrechnung.
                            if (FilesDatasupplier[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                KontoVerrechnung = FilesDatasupplier[i].Split(';').ElementAt(1).Replace("\"", string.Empty);

                                KontoVerrechnung = Convert.ToString(Convert.ToInt64(KontoVerrechnung));

                                break;
                            }
                        }

                        // Only the cash and clearing accounts are found here, and the other
                        // account parameters go in empty. An exception before this call, such as a
                        // non-numeric account field, is swallowed and SkrParameter is not called.
                        model.SkrParameter(model, KontoEROeffnung, KontoGezeichnetesKapital, KontoReserve1, KontoKassen, KontoVerrechnung, KontoWaehrung, "");
                    }

                    FilesListEventData.Clear();
                    FilesDatasupplier.Clear();
                }
                catch (Exception)
                {
                }

                //Länge Personenkonten
                try
                {
                    // Lengths are measured on the third field of customers.csv after quote
                    // removal. A numeric value is first rewritten through double, which drops
                    // leading zeros: 010042 is measured as 10042, length 5.
                    ReadAllLInesFile = Directory.EnumerateFiles(PathZeitraum, "customers.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (ReadAllLInesFile.Count > 0)
                    {
                        UebergabeTabelle = File.ReadAllLines(ReadAllLInesFile[0], encoding).ToList();

                        // The combined list is started afresh only when a customers file exists.
                        // Supplier lengths are appended to it below.
                        ALLLineLengthPersonen = new List<int>();

                        for (int i = 1; i < UebergabeTabelle.Count; i++)
                        {
                            string ContentToCheck = UebergabeTabelle[i].Split(';').ElementAt(2).Replace("\"", string.Empty);

                            double dOut;
                            if (Double.TryParse(ContentToCheck, out dOut))
                            {
                                ContentToCheck = dOut.ToString();
                            }

                            ALLLineLengthCustomers.Add(ContentToCheck.Length);
                            ALLLineLengthPersonen.Add(ContentToCheck.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }

                try
                {
                    // Same measurement for suppliers.csv. If no customers file was found, the
                    // combined list holds supplier lengths only.
                    ReadAllLInesFile = Directory.EnumerateFiles(PathZeitraum, "suppliers.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (ReadAllLInesFile.Count > 0)
                    {
                        UebergabeTabelle = new List<string>();

                        UebergabeTabelle = File.ReadAllLines(ReadAllLInesFile[0], encoding).ToList();

                        for (int i = 1; i < UebergabeTabelle.Count; i++)
                        {
                            string ContentToCheck = UebergabeTabelle[i].Split(';').ElementAt(2).Replace("\"", string.Empty);

                            double dOut;
                            if (Double.TryParse(ContentToCheck, out dOut))
                            {
                                ContentToCheck = dOut.ToString();
                            }

                            ALLLineLengthPersonen.Add(ContentToCheck.Length);
                            ALLLineLengthSuppliers.Add(ContentToCheck.Length);
                        }
                    }
                }
                catch (Exception)
                {
                }

                // Personen_Laengen receives the three length lists. Result is checked again
                // afterwards, and a false value returns the model with an empty Mandantennummer.
                model.Personen_Laengen(model, ALLLineLengthCustomers, ALLLineLengthSuppliers, ALLLineLengthPersonen);

                if (!model.Result)
                {
                    model.Mandantennummer = string.Empty;

                    liste_mandantenstamm.Add(model);

                    return liste_mandantenstamm;
                }

                if (!string.IsNullOrEmpty(model.LaengePersonenkonten))
                {
                    model.Art_Laenge_Personenkonten = "ermittelt";
                }

                // A dtb_mandant2.csv anywhere below the folder is passed to
                // MandantenstammGespeichert together with the model. Only then is
                // MandantenstammGespeichert called.
                List<string> ErkennungJahre = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

                if (ErkennungJahre.Count > 0)
                {
                    model.MandantenstammGespeichert(model, ErkennungJahre);
                }
            }

            ALLLineLengthPersonen.Clear();

            liste_mandantenstamm.Add(model);

            return liste_mandantenstamm;
        }

        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Every CSV below Path_Import is looked at, and a file path is kept only when its kind
            // is selected in faktoren. If several files match one kind, the last one enumerated
            // wins.
            FileInfo fileInfoFiles;

            string suppliers = string.Empty;
            string customers = string.Empty;
            string personals = string.Empty;
            string booking = string.Empty;
            string bookingDetails = string.Empty;
            string assets = string.Empty;
            string adressen = string.Empty;

            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fileInfoFiles = new FileInfo(item);

                string itemname = fileInfoFiles.Name.ToLower();

                // Tested in its own if, outside the else-if chain below, so a file can be taken as
                // the general-ledger file regardless of the other names.
                if (itemname.Contains("impersonalaccount.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        personals = fileInfoFiles.FullName;
                    }
                }

                // In the chain each file is assigned to the first kind whose text it contains.
                // Addresses are taken when either customers or suppliers are selected, because
                // both readers look them up.
                if (itemname.Contains("addresses.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        adressen = fileInfoFiles.FullName;
                    }
                }
                else if (itemname.Contains("customers.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        customers = fileInfoFiles.FullName;
                    }
                }
                else if (itemname.Contains("suppliers.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        suppliers = fileInfoFiles.FullName;
                    }
                }
                else if (itemname.Contains("booking.csv"))
                {
                    // booking.csv matches by substring. bookingdetails.csv does not contain that
                    // text, so it falls through to the next branch, and only the bookingDetails
                    // path feeds the booking conversion below.
                    if (faktoren.Chk_Buchungen)
                    {
                        booking = fileInfoFiles.FullName;
                    }
                }
                else if (itemname.Contains("bookingdetails.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        bookingDetails = fileInfoFiles.FullName;
                    }
                }
                else if (itemname.Contains("assets.csv"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        assets = fileInfoFiles.FullName;
                    }
                }
            }

            //Altsysteme

            long Alt_Multiply = 0;

            // Alt_Multiply is ten to the power of the old general-ledger length minus four: length
            // 4 gives 1, 6 gives 100 and 15 gives 100000000000. Any length outside 4 to 15 leaves
            // it 0, so every skip key built below becomes 0.
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            {
                Alt_Multiply = 1;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            {
                Alt_Multiply = 10;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            {
                Alt_Multiply = 100;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            {
                Alt_Multiply = 1000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            {
                Alt_Multiply = 10000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            {
                Alt_Multiply = 100000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            {
                Alt_Multiply = 1000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
            {
                Alt_Multiply = 10000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
            {
                Alt_Multiply = 100000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
            {
                Alt_Multiply = 1000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
            {
                Alt_Multiply = 10000000000;
            }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
            {
                Alt_Multiply = 100000000000;
            }

            //Alt System
            //AltSystem_1
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * Alt_Multiply)))
            {
                // Each configured old account is scaled to the old account length and stored as
                // text with value 0. For example, 9000 with multiplier 100 becomes key 900000. The
                // ContainsKey checks keep the same key from being added twice.
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * Alt_Multiply), 0);
            }

            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * Alt_Multiply)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * Alt_Multiply), 0);
            }

            //SKR03
            if (faktoren.Skr_Alt == "3")
            {
                // For old chart 3, accounts 1410 and 1411 are added as skip keys as well. With
                // multiplier 10 they become 14100 and 14110.
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1410 * Alt_Multiply)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1410 * Alt_Multiply), 0);
                }
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1411 * Alt_Multiply)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1411 * Alt_Multiply), 0);
                }
            }

            //SKR04
            if (faktoren.Skr_Alt == "4")
            {
                // For old chart 4, accounts 1210 and 1211 are added instead, scaled the same way.
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1210 * Alt_Multiply)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1210 * Alt_Multiply), 0);
                }
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1211 * Alt_Multiply)))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1211 * Alt_Multiply), 0);
                }
            }

            #region AdressStamm

            //AdressStamm
            if (!string.IsNullOrEmpty(adressen))
            {
                // Runs before the customer and supplier readers, which copy names and addresses
                // from Dict_Adressen.
                AdressStamm(adressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion AdressStamm

            #region DebitorenStamm

            //DebitorenStamm
            if (!string.IsNullOrEmpty(customers))
            {
                DebitorenStamm(customers, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion DebitorenStamm

            #region KreditorenStamm

            //KreditorenStamm
            if (!string.IsNullOrEmpty(suppliers))
            {
                KreditorenStamm(suppliers, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion KreditorenStamm

            #region SachkontenStamm

            //SachkontenStamm
            if (!string.IsNullOrEmpty(personals))
            {
                SachkontenStamm(personals, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            #endregion SachkontenStamm

            #region BuchungenMatching

            //BuchungenMatching
            if (!string.IsNullOrEmpty(bookingDetails))
            {
                // Bookings are read from the bookingdetails path chosen above. Abbruch is checked
                // once the booking conversion returns.
                BuchungenMatching(bookingDetails, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                if (faktoren.Abbruch)
                {
                    return;
                }
            }

            #endregion BuchungenMatching
        }

        private void AdressStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // No line is skipped here, so a header row is stored like any other. The first field
            // is the key that the customer and supplier files reference in their second field.
            List<string[]> SplitTable = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            const int Import_Start = 0;
            int lineNumber = Import_Start;
            foreach (string[] items in SplitTable)
            {
                lineNumber += 1;
                Personenkonto zeile = new Personenkonto();
                try
                {
                    zeile.KONTO = items[0];
                    zeile.KURZBEZ = items[1];

                    zeile.BEZEICHNUNG = items[2];
                    zeile.BEZEICHNUNG2 = items[3];
                    zeile.STRASSE = items[4];

                    // Every occurrence of DE in the country text becomes D. The ISO code is kept
                    // only when the field, with quotes removed, is exactly two characters long.
                    zeile.LAND = items[5].Replace("DE", "D");

                    if (items[5].Replace("\"", "").Length == 2)
                    {
                        zeile.LandIsoCode = items[5].Replace("\"", "");
                    }

                    zeile.ORT = items[6];

                    // The first row with a given key wins and later duplicates are ignored. The
                    // dictionary lives on the instance, so entries from earlier calls remain.
                    if (!Dict_Adressen.ContainsKey(zeile.KONTO))
                    {
                        Dict_Adressen.Add(zeile.KONTO, zeile);
                    }
                }

                catch (Exception e)
                {
                    // An OK answer from ErrorResult skips the faulty row. Any other answer ends
                    // reading this file at once.
                    if (zeile.ErrorResult(e, lineNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            SplitTable.Clear(); // Speicher freigeben
        }

        private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> SplitTable = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            const int Import_Start = 0;
            int lineNumber = Import_Start;
            // The first line is skipped as a header, so lineNumber counts data rows starting at 1.
            foreach (string[] items in SplitTable.Skip(1))
            {
                lineNumber += 1;

                Personenkonto zeile = new Personenkonto();

                try
                {
                    // Master records take the fiscal-year start as their date and the new client
                    // number.
                    zeile.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    zeile.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The second field is the key into Dict_Adressen and the third the old
                    // account. The account is normalized through double so leading zeros drop,
                    // e.g. 010042 becomes 10042.
                    string KeyAddresse = items[1];

                    zeile.AltKonto = items[2].Replace("\"", "");

                    double dOut;
                    if (Double.TryParse(zeile.AltKonto, out dOut))
                    {
                        zeile.AltKonto = dOut.ToString();
                    }

                    // Konverter_Konto_Personenkonten maps the old number to the new chart. With
                    // prefix replacement on, every D in the result is replaced by Praefix_Debitor,
                    // so D10042 with a prefix of 1 would become 110042.
                    zeile.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(zeile.AltKonto, faktoren.KrWechselAktiv);

                    if (faktoren.Praefix_Personen_Ersetzen)
                    {
                        zeile.KONTO = zeile.KONTO.Replace("D", faktoren.Praefix_Debitor);
                    }

                    double dOutReplace;
                    // A result that is still not numeric is never added. When KrWechselAktiv is
                    // false, the row is marked Abgelehnt and listed in the static
                    // Liste_Hinweis_Konten_Personenkonten; when it is true, the row is dropped
                    // without a note.
                    if (!Double.TryParse(zeile.KONTO, out dOutReplace))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            zeile.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(zeile);
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // A multiplier above 1 scales the number: 10042 times 10 is 100420. The
                        // scaled number must then lie between Neu_Skr_Von_Debitoren and
                        // Neu_Skr_Bis_Debitoren inclusive.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            zeile.KONTO = Convert.ToString(Convert.ToInt64(zeile.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if (Convert.ToInt64(zeile.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(zeile.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Out of range: an OK answer from Error_Multiplizieren lists the row
                            // as a hint and skips it. Any other answer stops the customer import
                            // before the final sort.
                            if (zeile.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(zeile);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }

                    // A row is added only when its address key is present in Dict_Adressen. A
                    // customer without an address entry, or with an empty key, never reaches
                    // ListeStammDebitoren.
                    if (!string.IsNullOrEmpty(KeyAddresse))
                    {
                        if (Dict_Adressen.ContainsKey(KeyAddresse))
                        {
                            zeile.KURZBEZ = Dict_Adressen[KeyAddresse].KURZBEZ;
                            zeile.BEZEICHNUNG = Dict_Adressen[KeyAddresse].BEZEICHNUNG;
                            zeile.BEZEICHNUNG2 = Dict_Adressen[KeyAddresse].BEZEICHNUNG2;
                            zeile.STRASSE = Dict_Adressen[KeyAddresse].STRASSE;
                            zeile.LAND = Dict_Adressen[KeyAddresse].LAND;
                            zeile.LandIsoCode = Dict_Adressen[KeyAddresse].LandIsoCode;
                            zeile.ORT = Dict_Adressen[KeyAddresse].ORT;

                            thirdPartyProvidersImport.ListeStammDebitoren.Add(zeile);
                        }
                    }
                }

                catch (Exception e)
                {
                    if (zeile.ErrorResult(e, lineNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            SplitTable.Clear(); // Speicher freigeben
            // Orders the whole list numerically by new account number. This line runs only when
            // the loop finished without an abort.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Same flow as DebitorenStamm, with the supplier prefix, the supplier range and
        /// ListeStammKreditoren.
        /// </summary>
        private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> SplitTable = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            const int Import_Start = 0;
            int lineNumber = Import_Start;
            foreach (string[] items in SplitTable.Skip(1))
            {
                lineNumber += 1;

                Personenkonto zeile = new Personenkonto();

                try
                {
                    zeile.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    zeile.MANDANT = faktoren.Mandant_Nummer_Neu;

                    string KeyAddresse = items[1];

                    zeile.AltKonto = items[2].Replace("\"", "");

                    double dOut;
                    if (Double.TryParse(zeile.AltKonto, out dOut))
                    {
                        zeile.AltKonto = dOut.ToString();
                    }

                    zeile.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(zeile.AltKonto, faktoren.KrWechselAktiv);

                    if (faktoren.Praefix_Personen_Ersetzen)
                    {
                        // Every K in the converted number is replaced by Praefix_Kreditor before
                        // the numeric check.
                        zeile.KONTO = zeile.KONTO.Replace("K", faktoren.Praefix_Kreditor);
                    }

                    double dOutReplace;
                    if (!Double.TryParse(zeile.KONTO, out dOutReplace))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            zeile.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(zeile);
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    else
                    {
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            zeile.KONTO = Convert.ToString(Convert.ToInt64(zeile.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The range check is inclusive, with Neu_Skr_Von_Kreditoren and
                        // Neu_Skr_Bis_Kreditoren as its bounds.
                        if (Convert.ToInt64(zeile.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(zeile.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (zeile.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(zeile);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }

                    if (!string.IsNullOrEmpty(KeyAddresse))
                    {
                        if (Dict_Adressen.ContainsKey(KeyAddresse))
                        {
                            zeile.KURZBEZ = Dict_Adressen[KeyAddresse].KURZBEZ;
                            zeile.BEZEICHNUNG = Dict_Adressen[KeyAddresse].BEZEICHNUNG;
                            zeile.BEZEICHNUNG2 = Dict_Adressen[KeyAddresse].BEZEICHNUNG2;
                            zeile.STRASSE = Dict_Adressen[KeyAddresse].STRASSE;
                            zeile.LAND = Dict_Adressen[KeyAddresse].LAND;
                            zeile.LandIsoCode = Dict_Adressen[KeyAddresse].LandIsoCode;
                            zeile.ORT = Dict_Adressen[KeyAddresse].ORT;

                            // Only suppliers whose address key is found in Dict_Adressen are
                            // added, as with customers.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(zeile);
                        }
                    }
                }

                catch (Exception e)
                {
                    if (zeile.ErrorResult(e, lineNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            SplitTable.Clear(); // Speicher freigeben
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> SplitTable = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            const int Import_Start = 0;
            int lineNumber = Import_Start;
            foreach (string[] items in SplitTable.Skip(1))
            {
                lineNumber += 1;

                Sachkonto zeile = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    zeile.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    zeile.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The first line is skipped as a header. The second field is the old account,
                    // normalized through double so leading zeros drop.
                    zeile.AltKonto = items[1].Replace("\"", "");

                    double dOut;
                    if (Double.TryParse(zeile.AltKonto, out dOut))
                    {
                        zeile.AltKonto = dOut.ToString();
                    }

                    // The third field, with quotes removed and trailing spaces trimmed, serves as
                    // both name and short name.
                    zeile.BEZEICHNUNG = items[2].Replace("\"", "").TrimEnd();
                    zeile.KURZBEZ = items[2].Replace("\"", "").TrimEnd();
                    zeile.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(zeile.AltKonto, faktoren.KrWechselAktiv);

                    // If the converted number contains a dot, the part before it is the main
                    // account and the part after it a sub-account. For example, 4400.01 gives
                    // account 4400 and sub-account 01. The name goes to the sub-account and the
                    // main account's names are cleared.
                    var splitSachkonto = zeile.KONTO.Split('.');
                    if (splitSachkonto.Length > 1)
                    {
                        zeile.KONTO = splitSachkonto[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitSachkonto[1], zeile.BEZEICHNUNG, splitSachkonto[0]);
                        zeile.KURZBEZ = "";
                        zeile.BEZEICHNUNG = "";
                    }

                    double dOutReplace;
                    // Numeric accounts are widened by Sachkonto_Nummern_Erweitern. Non-numeric
                    // ones are skipped, and are listed as rejected only when KrWechselAktiv is
                    // false.
                    if (Double.TryParse(zeile.KONTO, out dOutReplace))
                    {
                        zeile.Sachkonto_Nummern_Erweitern(zeile, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            zeile.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(zeile);
                        }

                        continue;
                    }

                    zeile.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(zeile);

                    // The sub-account is added only when its SATZARTUKTO reads UK. The main
                    // account is added in either case.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }

                catch (Exception e)
                {
                    if (zeile.ErrorResult(e, lineNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            SplitTable.Clear(); // Speicher freigeben

            // Both lists are ordered numerically: main accounts by number, and sub-accounts by
            // main account and then by sub-account number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        private void BuchungenMatching(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Accepted rows collect here and are handed on in one call after the whole file is
            // read.
            List<Buchung> liste = new List<Buchung>();

            // de-DE treats the comma as decimal separator and the dot as group separator, so
            // 1.234,56 reads as 1234.56.
            CultureInfo CultInfo = CultureInfo.CreateSpecificCulture("de-DE");

            List<string[]> SplitTable = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            const int Import_Start = 0;
            int lineNumber = Import_Start;
            // No line is skipped; the header is recognised by its content below. The row is read
            // up to index 18, so it needs at least 19 fields, and a shorter row throws into
            // ErrorResult.
            foreach (string[] items in SplitTable)
            {
                lineNumber += 1;

                Buchung zeile = new Buchung();
                Unterkonto UKTO = new Unterkonto();
                try
                {
                    zeile.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //KontoNummer
                    //Column13 = accountnumber Kontonummer → impersonalaccounts.LogicalId

                    zeile.AltKonto = items[12].Replace("\"", "");
                    // A thirteenth field reading impersonalaccountnumber marks the header row,
                    // which is skipped.
                    if (zeile.AltKonto.ToLower().Equals("impersonalaccountnumber"))
                    {
                        continue;
                    }

                    // The account falls back from the thirteenth field to the fifteenth and then
                    // the seventeenth, taking the first that is not empty.
                    if (string.IsNullOrEmpty(zeile.AltKonto))
                    {
                        zeile.AltKonto = items[14].Replace("\"", "");
                        if (string.IsNullOrEmpty(zeile.AltKonto))
                        {
                            zeile.AltKonto = items[16].Replace("\"", "");
                        }
                    }

                    double dOutKonto;
                    // Numeric text is normalized through double so leading zeros drop before
                    // conversion and the skip check.
                    if (Double.TryParse(zeile.AltKonto, out dOutKonto))
                    {
                        zeile.AltKonto = dOutKonto.ToString();
                    }

                    // A leading K or D marks a supplier or customer account. Every occurrence of
                    // that letter is replaced by the matching prefix, so K70001 with a prefix of 7
                    // becomes 770001.
                    if (zeile.AltKonto.StartsWith("K"))
                    {
                        zeile.AltKonto = zeile.AltKonto.Replace("K", faktoren.Praefix_Kreditor);
                    }
                    else if (zeile.AltKonto.StartsWith("D"))
                    {
                        zeile.AltKonto = zeile.AltKonto.Replace("D", faktoren.Praefix_Debitor);
                    }

                    // The twelfth field is kept as the document number.
                    zeile.BELEGNR = items[11].Replace("\"", "");

                    // Ermitteln_Konto converts the old account to the new chart, and Abgelehnt is
                    // checked right after it. Rejected rows go to the static
                    // Liste_Hinweis_Konten_Buchungen and are skipped.
                    zeile.KONTO = zeile.Ermitteln_Konto(faktoren, kontenrahmen_Alt, UKTO).ToString();

                    if (zeile.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(zeile);
                        continue;
                    }

                    bool resultSkip = false;

                    // A numeric old account goes through Int64 so it has the same text form as the
                    // skip keys built in DatenEinlesen. For example, 1410 scaled to six digits is
                    // looked up as 141000.
                    double dOut;
                    if (Double.TryParse(zeile.AltKonto, out dOut))
                    {
                        resultSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(zeile.AltKonto).ToString());
                    }
                    else
                    {
                        resultSkip = kontenrahmen_Alt.SkipKonto_Check(zeile.AltKonto);
                    }

                    // Bookings on skip accounts are dropped entirely, before the counter account
                    // is read.
                    if (resultSkip)
                    {
                        continue;
                    }

                    // The counter account falls back from the fourteenth field to the sixteenth,
                    // seventeenth and eighteenth, and finally to Neu_Skr_VerrechnungsKonto.
                    zeile.AltGegenkonto = items[13].Replace("\"", "");

                    if (string.IsNullOrEmpty(zeile.AltGegenkonto))
                    {
                        zeile.AltGegenkonto = items[15].Replace("\"", "");
                        if (string.IsNullOrEmpty(zeile.AltGegenkonto))
                        {
                            zeile.AltGegenkonto = items[16].Replace("\"", "");
                            if (string.IsNullOrEmpty(zeile.AltGegenkonto))
                            {
                                zeile.AltGegenkonto = items[17].Replace("\"", "");
                                if (string.IsNullOrEmpty(zeile.AltGegenkonto))
                                {
                                    zeile.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                }
                            }
                        }
                    }

                    // Here prefix replacement runs before numeric normalization, the reverse of
                    // the order used for the account above.
                    if (zeile.AltGegenkonto.StartsWith("K"))
                    {
                        zeile.AltGegenkonto = zeile.AltGegenkonto.Replace("K", faktoren.Praefix_Kreditor);
                    }
                    else if (zeile.AltGegenkonto.StartsWith("D"))
                    {
                        zeile.AltGegenkonto = zeile.AltGegenkonto.Replace("D", faktoren.Praefix_Debitor);
                    }

                    double dOutGcKonto;
                    if (Double.TryParse(zeile.AltGegenkonto, out dOutGcKonto))
                    {
                        zeile.AltGegenkonto = dOutGcKonto.ToString();
                    }

                    // A rejected counter account drops the row without adding it to the hint list.
                    zeile.GEGENKONTO = zeile.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, UKTO).ToString();

                    if (zeile.Abgelehnt)
                    {
                        continue;
                    }

                    // Everything after the first four characters of the third field is read as the
                    // fiscal month, so characters 03 there give 3. BuchungsMonat turns that month
                    // into the booking date.
                    zeile.WjMonat = Convert.ToInt32(items[2].Replace("\"", string.Empty).Substring(4));
                    zeile.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(zeile.WjMonat)).ToShortDateString();
                    // Calendar month and year are read back from the booking date's short date
                    // text.
                    zeile.KaldenderJahrMonat = DateTime.Parse(zeile.BUCHUNGSDATUMTAG).Month.ToString();
                    zeile.KaldenderJahrJahr = DateTime.Parse(zeile.BUCHUNGSDATUMTAG).Year.ToString();

                    //BELEGDATUM
                    zeile.BELEGDATUM = items[9].Replace("\"", "");
                    // The tenth field must convert to a date, otherwise the row throws into
                    // ErrorResult. BelegdatumsPruefung_mit_BuchungsdatumTag then compares it with
                    // the booking date.
                    zeile.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(zeile.BELEGDATUM), faktoren);

                    //BuchungsText
                    zeile.BUCHUNGSTEXT = items[10].Replace("\"", "");

                    double dCreditVonS = 0;
                    double dCreditVonH = 0;
                    double dUmsatzsteuer = 0;

                    string sCreditVonS = items[4].Replace("\"", "");
                    if (sCreditVonS.Contains("-"))
                    {
                        Convert.ToDouble(sCreditVonS.Replace("-", string.Empty), CultInfo);
                    }
                    else
                    {
                        Convert.ToDouble(sCreditVonS, CultInfo);
                    }

                    // The sixth and seventh fields are debit and credit, and the eighth the tax. A
                    // minus sign anywhere in the text is removed and the value negated, so 12,50-
                    // becomes -12.5.
                    string CreditVonS = items[5].Replace("\"", "");
                    if (CreditVonS.Contains("-"))
                    {
                        //multiply -1
                        dCreditVonS = Convert.ToDouble(CreditVonS.Replace("-", string.Empty), CultInfo) * -1;
                    }
                    else
                    {
                        dCreditVonS = Convert.ToDouble(CreditVonS, CultInfo);
                    }

                    string CreditVonH = items[6].Replace("\"", "");
                    if (CreditVonH.Contains("-"))
                    {
                        //multiply -1
                        dCreditVonH = Convert.ToDouble(CreditVonH.Replace("-", string.Empty), CultInfo) * -1;
                    }
                    else
                    {
                        dCreditVonH = Convert.ToDouble(CreditVonH, CultInfo);
                    }

                    string Steuer = items[7].Replace("\"", "");
                    if (Steuer.Contains("-"))
                    {
                        //multiply -1
                        dUmsatzsteuer = Convert.ToDouble(Steuer.Replace("-", string.Empty), CultInfo) * -1;
                    }
                    else
                    {
                        dUmsatzsteuer = Convert.ToDouble(Steuer, CultInfo);
                    }

                    // Amount equals debit plus credit minus tax, rounded to two places. For
                    // example, 119,00 debit, 0 credit and 19,00 tax give 100.00.
                    zeile.BETRAG = Math.Round(dCreditVonS + dCreditVonH - dUmsatzsteuer, 2);

                    // A zero amount drops the row.
                    if (zeile.BETRAG == 0)
                    {
                        continue;
                    }

                    // A negative amount is stored as BetragHaben and a positive one as BetragSoll,
                    // each keeping its sign.
                    if (zeile.BETRAG < 0)
                    {
                        zeile.BetragHaben = zeile.BETRAG;
                    }
                    else
                    {
                        zeile.BetragSoll = zeile.BETRAG;
                    }

                    // If either side is one of the three configured Sv accounts, the row gets key
                    // 7 and its amount is also stored as BetragSaldovortrag; otherwise it gets key
                    // 4. Both accounts must be numeric at this point, or the row goes to
                    // ErrorResult.
                    if (Convert.ToInt64(zeile.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(zeile.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        zeile.BUCHUNGSSL = "7";
                        zeile.BetragSaldovortrag = zeile.BETRAG;
                    }
                    else if (Convert.ToInt64(zeile.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(zeile.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        zeile.BUCHUNGSSL = "7";
                        zeile.BetragSaldovortrag = zeile.BETRAG;
                    }
                    else if (Convert.ToInt64(zeile.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(zeile.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        zeile.BUCHUNGSSL = "7";
                        zeile.BetragSaldovortrag = zeile.BETRAG;
                    }
                    else
                    {
                        zeile.BUCHUNGSSL = "4";
                    }

                    // The nineteenth field is kept as SortNumber.
                    zeile.SortNumber = items[18].Replace("\"", "");

                    liste.Add(zeile);
                }

                catch (Exception e)
                {
                    if (zeile.ErrorResult(e, lineNumber).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            SplitTable.Clear();

            // All accepted rows go to Buchungen_Einzeln_BSL4 together. An aborted read returns
            // earlier and passes nothing on.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(liste, faktoren);
        }

        private void AnlagenbuchhaltungStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reader for one line, rebuilt for every parse attempt.
            StringReader strRead;

            //BewegKey's

            //1         First Entry
            //2         Additions
            //3         Disposals
            //4         Write-up
            //9         Last Entry

            //BewegArtNr
            //100-109   Start Entries
            //200-209   Addtions
            //300-309   Disposals
            //400-409   Write-up
            //901       Updating of useful life
            //902       Unscheduled write-off
            //903       Re-evaluation

            List<string> liste = new List<string>();
            // The whole file is read with the instance encoding. The loop starts at the second
            // line and stops before the last one, so the first and last lines are never converted.
            liste = File.ReadAllLines(path, encoding).ToList();

            //Zeilenweise
            for (int i = 1; i < liste.Count - 1; i++)
            {
                string[] SplitArray;
                Wirtschaftsgut wg = new Wirtschaftsgut();
                Inventarentwicklung invEntw = new Inventarentwicklung();
                InventarBewegung invBew = new InventarBewegung();

                try
                {
                    // Each line is parsed as tab-delimited with quoted fields, so a tab inside
                    // quotes stays in its field.
                    strRead = new StringReader(liste[i]);

                    using (TextFieldParser TextParser = new TextFieldParser(strRead))
                    {
                        TextParser.Delimiters = new string[] { "\t" };
                        TextParser.TextFieldType = FieldType.Delimited;
                        TextParser.HasFieldsEnclosedInQuotes = true;

                        //Alles in ein string-Array schreiben wenn das Trennzeichen zwischen den Anführungszeichen steht
                        SplitArray = TextParser.ReadFields();
                    }

                    strRead.Dispose();
                    strRead = null;
                }
                catch (Exception)
                {
                    // If the quoted parse throws, the same line is parsed again with quotes
                    // treated as ordinary characters; the quotes are removed from each field
                    // afterwards.
                    strRead = new StringReader(liste[i]);

                    using (TextFieldParser TextParser = new TextFieldParser(strRead))
                    {
                        TextParser.Delimiters = new string[] { "\t" };
                        TextParser.TextFieldType = FieldType.Delimited;
                        TextParser.HasFieldsEnclosedInQuotes = false;

                        //Alles in ein string-Array schreiben wenn das Trennzeichen zwischen den Anführungszeichen steht
                        SplitArray = TextParser.ReadFields();
                    }

                    strRead.Dispose();
                    strRead = null;
                }

                try
                {
                    wg.Buchungskreis = 0;

                    //Inventarnummern aufteilen: 2549-1
                    string[] field = SplitArray[0].Replace("\"", "").Split('-');

                    // The first field is an inventory number such as 2549-1. The part before the
                    // dash is the old account and is converted to the new chart. The id is that
                    // number with the suffix appended, 25491, or the number alone when there is no
                    // dash.
                    long intKtoNr = Convert.ToInt64(field[0].Replace("\"", ""));
                    wg.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(intKtoNr), faktoren.KrWechselAktiv));

                    string[] SplitKonto = wg.FibuKonto.ToString().Split('.');

                    if (SplitKonto.Length > 1)
                    {
                        wg.FibuKonto = Convert.ToInt64(SplitKonto[0]);
                    }

                    wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

                    if (field.Length == 2)
                    {
                        wg.WgId = intKtoNr + field[1].Replace("\"", string.Empty);
                    }
                    else
                    {
                        wg.WgId = intKtoNr + "";
                    }

                    wg.Inventarnummer = wg.WgId;

                    // Semicolons in the name are replaced by spaces.
                    wg.InventarBezeichnung = SplitArray[1].Replace("\"", "").Replace(";", " ");

                    //NAFA_ART-----------------------------------
                    wg.Afa_Art = SplitArray[3].Replace("\"", "");
                    // Old depreciation codes map to target codes: empty and k to 80, deg and d/l
                    // to 2, geb to 12, gwg and hsv to 4, kts, lin and sb to 1, sas and spo to 7.
                    // Any other code keeps its raw text and gets no label.
                    if (string.IsNullOrEmpty(wg.Afa_Art))
                    {
                        wg.Afa_Art = "80";
                        wg.Afa_ArtText = "keine Afa";
                    }
                    else if (wg.Afa_Art.Equals("deg"))
                    {
                        wg.Afa_Art = "2";
                        wg.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wg.Afa_Art.Equals("d/l"))
                    {
                        wg.Afa_Art = "2";
                        wg.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wg.Afa_Art.Equals("geb"))
                    {
                        wg.Afa_Art = "12";
                        wg.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wg.Afa_Art.Equals("gwg"))
                    {
                        wg.Afa_Art = "4";
                        wg.Afa_ArtText = "GWG";
                    }
                    else if (wg.Afa_Art.Equals("hsv"))
                    {
                        wg.Afa_Art = "4";
                        wg.Afa_ArtText = "GWG";
                    }
                    else if (wg.Afa_Art.Equals("k"))
                    {
                        wg.Afa_Art = "80";
                        wg.Afa_ArtText = "Keine Afa";
                    }
                    else if (wg.Afa_Art.Equals("kts"))
                    {
                        wg.Afa_Art = "1";
                        wg.Afa_ArtText = "Linear";
                    }
                    else if (wg.Afa_Art.Equals("lin"))
                    {
                        wg.Afa_Art = "1";
                        wg.Afa_ArtText = "Linear";
                    }
                    else if (wg.Afa_Art.Equals("sas"))
                    {
                        wg.Afa_Art = "7";
                        wg.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wg.Afa_Art.Equals("sb"))
                    {
                        wg.Afa_Art = "1";
                        wg.Afa_ArtText = "Linear";
                    }
                    else if (wg.Afa_Art.Equals("spo"))
                    {
                        wg.Afa_Art = "7";
                        wg.Afa_ArtText = "Pool-GWG";
                    }

                    // The acquisition date also serves as depreciation start. Useful life in years
                    // becomes months, e.g. 5 becomes 60. The sixth to ninth fields fill
                    // AKHKBeginnWj, AKHKEndeWj, NAfaVj and the depreciation amount, converted with
                    // the current culture.
                    wg.AKHKDatum = SplitArray[2].Replace("\"", "");
                    wg.Afa_BeginnDatum = wg.AKHKDatum;
                    //NutzungsDauer_Monate
                    wg.NutzungsdauerMonate = Convert.ToInt32(SplitArray[4].Replace("\"", "")) * 12;

                    //AKHK
                    wg.AKHKBeginnWj = Convert.ToDouble(SplitArray[5].Replace("\"", ""));
                    wg.AKHKEndeWj = Convert.ToDouble(SplitArray[6].Replace("\"", ""));

                    //NAFA_VJ
                    wg.NAfaVj = Convert.ToDouble(SplitArray[7].Replace("\"", ""));

                    //AFA_Zugang
                    double Abschreibung = Convert.ToDouble(SplitArray[8].Replace("\"", ""));

                    string ISSBA = SplitArray[0].Replace("\"", "");

                    if (wg.AKHKBeginnWj == 0)
                    {
                        wg.NAfaVj = 0;
                    }

                    // Fixed flag values set for every asset, independent of the input line.
                    wg.Restwert = 1;

                    wg.UebDegLin = "1";
                    wg.WirkGlAfaBetrag = "1";
                    wg.Rundung = "1";
                    wg.UstObjekt = "1";

                    // The development record copies number, name, account, life and cost values
                    // from the asset. Its book-value addition, disposal and write-up come from its
                    // own Akhk fields.
                    invEntw.Buchungskreis = 0;
                    invEntw.Inventarnummer = wg.Inventarnummer;
                    invEntw.Bezeichnung = wg.InventarBezeichnung;
                    invEntw.FibuKonto = wg.FibuKonto;
                    invEntw.GesNd = wg.NutzungsdauerMonate;
                    invEntw.Akhk_Datum = wg.AKHKDatum;
                    invEntw.Akhk_BeginnWj = wg.AKHKBeginnWj;
                    invEntw.Akhk_EndeWj = wg.AKHKEndeWj;
                    invEntw.Buchwert_Zugang = invEntw.Akhk_Zugang;
                    invEntw.Buchwert_Abgang = invEntw.Akhk_Abgang;
                    invEntw.Buchwert_Zuschreibung = invEntw.Akhk_Zuschreibung;

                    // The depreciation amount from the ninth field is used as both addition
                    // depreciation and depreciation book value.
                    invEntw.Afa_Zugang = Abschreibung;
                    invEntw.Buchwert_Afa = Abschreibung;

                    //Die Ermittlung vom aktuellen Buchwert kann sich je nachdem was als Import genutzt wird unterscheiden.
                    // Inventory ListInventarEntwicklung
                    //StWert_WjEnd
                    invEntw.Buchwert_EndeWj = wg.StWertWjEnd;

                    //StWert_WjBeg
                    invEntw.Buchwert_BeginnWj = wg.StWertWjBeg;

                    invEntw.Afa_BeginnDatum = wg.Afa_BeginnDatum;
                    invEntw.Afa_BeginnWj = wg.NAfaVj;
                    invEntw.Afa_EndeWj = wg.NAfaWjEnd;

                    if (invEntw.Akhk_Zugang > 0)
                    {
                        //Für Zugang einfach für Afa den Zugangswert setzen
                        invEntw.Afa_Zugang = Abschreibung;
                    }

                    invEntw.Afa_Art = wg.Afa_Art;

                    invEntw.UstObjekt = "1";

                    //Abgang
                    if (invEntw.Akhk_Abgang != 0)
                    {
                        // For a non-zero Akhk_Abgang, the disposal book value is the opening book
                        // value minus the depreciation amount. The disposal depreciation is
                        // opening plus addition depreciation, rounded to two places.
                        invEntw.Buchwert_Abgang = invEntw.Buchwert_BeginnWj - Abschreibung;

                        invEntw.Afa_Abgang = Math.Round(invEntw.Afa_BeginnWj + invEntw.Afa_Zugang, 2);
                    }

                    // Asset and development records are added for every line that converts without
                    // error.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wg);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(invEntw);

                    invBew.Buchungskreis = 0;
                    invBew.WgId = wg.WgId;

                    // Each asset also gets an opening movement with key 1 and type 100, dated at
                    // the fiscal-year start. It is added only when its acquisition amount text
                    // converts to a non-zero number.
                    invBew.BewegKey = "1";
                    invBew.BewegDatum = faktoren.Wj_Beginn;
                    invBew.BewegArtNr = "100";
                    invBew.BewegArtText = "\"Vortrag\"";

                    invBew.IntNrBeweg = "1";

                    invBew.KzIntExt = "i";
                    invBew.StWert = wg.StWertWjBeg.ToString();
                    invBew.AhkBetrag = wg.AKHKBeginnWj.ToString();

                    invBew.NAfa = wg.NAfaVj;

                    if (Convert.ToDouble(invBew.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(invBew);
                    }
                }
                catch (Exception e)
                {
                    // Errors show the inventory number, name and line index. OK continues with the
                    // next line and Cancel ends the asset import.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wg.Inventarnummer + Environment.NewLine + "Bezeichnung: " + wg.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + e.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Stop))
                    {
                        case DialogResult.OK:
                            {
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                return;
                            }
                    }
                }
            }
        }

        /// <summary>
        /// Address rows keyed by the export's address id, filled by AdressStamm and read by
        /// DebitorenStamm and KreditorenStamm. Nothing here clears it, so it holds entries from
        /// every call on this instance.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Adressen = new Dictionary<string, Personenkonto>();

        /// <summary>
        /// Used for every file this class reads. It is UTF-8 unless the caller sets another before
        /// reading.
        /// </summary>
        public Encoding encoding
        {
            get;
            set;
        } = Encoding.UTF8;
    }
}
