/*
 * Detects a bookkeeping export by its file names and reads company master data from it. It can
 * copy a multi-year export into one folder per year, and it converts the chart of accounts,
 * journal, balance list and fixed-asset lists into the import lists held by
 * ThirdPartyProvidersImport. The host calls CanConvert and SetControls first, then
 * MandantenstammAusWirtschaftsjahr to fill the company record (the automatic path splits years
 * there), and finally DatenEinlesen, which finds one year's files and runs the converters in a
 * fixed order. EinzelneKonten must run before Konten because it fills Dict_Konten_Einzeln, and
 * Konten must run before Saldenliste because it fills Dict_Beschriftungen. Every file is
 * tab-separated text read with the encoding property. Row errors go to message boxes that either
 * skip the row or stop the current step.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// The two dictionaries below live as long as this instance, so all conversion steps of one run
    /// must use the same object; results from an earlier run on the same object can still be in
    /// them.
    /// </summary>
    class Lexware : IThirdPartyProvider
    {
        /// <summary>
        /// Maps a converted general-ledger account number to the short label from the chart of
        /// accounts. Konten fills it and Saldenliste reads it to label balances. Only the first
        /// label per account is stored and the dictionary is never cleared, so a label from an
        /// earlier run on the same instance is kept over a later one.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Maps each old account number from the balance list to its converted number.
        /// EinzelneKonten replaces it with a new dictionary on every call. When it holds entries,
        /// Konten imports only the chart rows whose old number appears as a key.
        /// </summary>
        private Dictionary<string, string> Dict_Konten_Einzeln = new Dictionary<string, string>();

        #region CompanyDefault
        //
        //Classenkommandos
        //
        public string Aufbereitungsart { get { return "BSL 4"; } }
        /// <summary>
        /// The properties from here on are fixed answers for the host's option form: an *_Enabled
        /// value decides whether the user may change a checkbox, and *_Checked gives its preset.
        /// Client data is preset on but locked, open-item lists are off and locked, and all prefix
        /// options are off with prefix values of 0. The settable properties are the only ones the
        /// host can change.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return true; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return true; } }
        /// <summary>
        /// Windows-1252 is used for every file read in this class unless the host assigns another
        /// encoding first. It goes to File.ReadAllLines for the company, chart and asset files and
        /// to Faktoren.PrepareData for the chart, journal and balance list.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }



        #endregion
        /// <summary>
        /// Gibt den Namen dieser Klasse zurück
        /// </summary>
        public string NameDerKlasse
        {
            // This class does not override ToString, so the object default applies and the
            // namespace-qualified type name is returned. MandantenstammAusWirtschaftsjahr keeps
            // only the text after the last dot, which is the bare class name.
            get { return ToString(); }
        }
        
        /// <summary>
        /// Prüft ob ein Anbieter eine zu konvertierende Fibu ist (mit den relevanten Mindest Dateien) 
        /// </summary>
        /// <param name="FremdanbieterInfos">Dateinamen</param>
        /// <returns>Anbieter gefunden</returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // A file set counts as this export only when the file names contain all three markers
            // firma_, jour_bp and ktpl_bp. A balance list (sald_bp) is not required. For example,
            // firma_bp2021.txt, JOUR_BP2021.TXT and ktpl_bp2021.txt give true, because each name
            // is lower-cased before the substring test and the markers are already lower-case. An
            // empty list gives false.
            bool isAnbieter = false;

            string firma_ = "firma_";
            bool GF_firma_ = false;

            string jour = "jour_bp";
            bool GF_jour = false;

            string ktpl_ = "ktpl_bp";
            bool GF_ktpl_ = false;

            string sald_ = "sald_bp";
            bool GF_sald_ = false;

            foreach (var FremdanbieterInfo in FremdanbieterInfos)
            {
                // FileInfo only parses the path here; the file does not have to exist, and the
                // folder part of the path never affects the match because only Name is tested.
                FileInfo fileInfo = new FileInfo(FremdanbieterInfo);

                if (fileInfo.Name.ToLower().Contains(firma_))
                    GF_firma_ = true;

                if (fileInfo.Name.ToLower().Contains(jour))
                    GF_jour = true;

                if (fileInfo.Name.ToLower().Contains(ktpl_))
                    GF_ktpl_ = true;

                if (fileInfo.Name.ToLower().Contains(sald_))
                    GF_sald_ = true;

            }

            if (GF_firma_ && GF_jour && GF_ktpl_)
                isAnbieter = true;

            return isAnbieter;
        }

        /// <summary>
        /// Gibt die Provider dieses Datenanbieters zurück
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new list is built on every call, so a caller may change the returned list without
            // affecting later calls. SetControls compares provider names against these entries.
            List<string> Provider = new List<string>() 
            { 
                "Lexware Buchhalter", 
                "Lexware Financial Office", 
                "Lexware Premium", 
                "Lexware Professional", 
                "Lexware neue Steuerkanzlei" 
            };

            return Provider;
        }

        /// <summary>
        /// Prüft, ob dieser Datenanbieter die Fibu zur Konvertierung anbietet.
        /// </summary>
        /// <param name="ProviderName">Der Provider</param>
        /// <returns>True/false</returns>
        public bool SetControls(string ProviderName)
        {
            // Returns true only when ProviderName equals one of the EmbeddedProvider entries
            // exactly, with case and spacing as written. An unknown name or null gives false,
            // because null never equals a list entry.
            bool Found = false;

            foreach (var PName in EmbeddedProvider())
            {
                if (PName == ProviderName)
                {
                    Found = true;
                    break;
                }
            }

            return Found;
        }





        /// <summary>
        /// Versucht aus den Wirtschaftsjahren die Mandantenstamm zu ermitteln
        /// </summary>
        /// <param name="ProviderName">Der Provider des Datenanbieter</param>
        /// <param name="PathZeitraum">Der Pfad mit den Wirtschaftsjahren (und Mandanten)</param>
        /// <param name="ErkennungArt">Die Art der Erkennung (manuell = manueller modus, automatisch = semi-)</param>
        /// <returns>Liste der Mandantenstamm</returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Returns a list holding one Mandantenstamm. The manual path lets Analyse check the
            // folder. The automatic path marks the record valid and may split a multi-year export,
            // which clears Result again. With a cleared Result, the record is returned at once
            // when Analyse.ErrorResult answers OK. A valid result either reports split folders or
            // reads the company and chart files into the record. Paths that reach the end also
            // apply an optional saved dtb_mandant2.csv.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Mandantenstamm = new List<Mandantenstamm>();

            FileInfo fileInfo;

            // This single record is filled by every step and is the only element of the returned
            // list. The catch below replaces it with a new, empty object when reading the company
            // file fails.
            Mandantenstamm mandantenstamm = new Mandantenstamm();


            //1. Schritt Fibu auf Kompatibilität für Mandanten validieren
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            else
            {
                // On the automatic path the record starts as valid. AufteilungWirtschaftsJahre
                // sets Result back to false whenever it found more than one journal, whether or
                // not the user agreed to split.
                mandantenstamm.Result = true;
                AufteilungWirtschaftsJahre(PathZeitraum, mandantenstamm);
            }


            // A false Result means the folder was rejected or years were split. If
            // Analyse.ErrorResult answers OK, the record is returned without the file reads below;
            // any other answer falls through to the saved-settings step at the end and still
            // returns the record.
            if (mandantenstamm.Result == false)
            { 
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandantenstamm.Add(mandantenstamm);
                    return Mandantenstamm;
                }
            }
            else
            {
                // When Analyse reports several years, the folders it lists are shown to the user.
                // The record is returned with an empty client number and Result false, so the
                // caller gets an invalid record instead of one built from a mixed folder.
                if (analyse.MehrereJahreGefunden == true)
                {
                    //Mehrere Jahre in Liste in ausgabe packen
                    string Konkatenation = string.Empty;
                    foreach (var item in analyse.ListNeuesVerzeichnis)
                    {
                        // Each folder name is followed by CR LF, so the message shows one folder
                        // per line.
                        Konkatenation = Konkatenation + item + "\r\n";
                    }

                    MessageBox.Show("Die Jahre wurden im Ordner \r\n\r\n" + Konkatenation + "\r\naufgeteilt. Wählen Sie den richtigen Ordner aus und beginnen dann mit der Konvertierung.", ProviderName, MessageBoxButtons.OK, MessageBoxIcon.Information);

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;

                    Mandantenstamm.Add(mandantenstamm);

                    return Mandantenstamm;
                }
                else
                {
                    List<string> ListFundstelle = new List<string>();

                    //2. Schritt Fundstellen ermitteln
                    {
                        var listReturnFile = new List<string>();
                        try
                        {
                            // The search pattern is firma_bp*.txt, because ToLower only touches
                            // the literal, and all subfolders are searched. Every file found is
                            // read in turn into the same record, so with several company files the
                            // last one enumerated decides the values.
                            listReturnFile = Directory.EnumerateFiles(PathZeitraum, "firma_bp" + "*.txt".ToLower(), SearchOption.AllDirectories).ToList();

                            for (int ii = 0; ii < listReturnFile.Count; ii++)
                            {
                                fileInfo = new FileInfo(listReturnFile[ii]);

                                // The whole file is read, but only the second line, index 1 after
                                // the column header, is used below. A file with fewer than two
                                // lines leaves the record unchanged.
                                ListFundstelle = File.ReadAllLines(fileInfo.FullName, encoding).ToList();

                                // The year comes from the file name: firma_bp2021.txt first loses
                                // firma_bp and then .txt, leaving 2021. The longer layout below
                                // replaces this value with the start year of the fiscal period.
                                var Jahr = fileInfo.Name.Replace("firma_bp", "").Replace(".txt", "");

                                for (int jj = 0; jj < ListFundstelle.Count; jj++)
                                {
                                    if (jj == 1)
                                    {
                                        var Fundstellen = ListFundstelle[jj].Split('\t');

                                        // Exactly twelve tab fields select the shorter layout:
                                        // column 5 is the phone number, 6 the fax, 7 the currency,
                                        // 8 the tax type and 10 the fiscal period, and the year
                                        // comes from the file name. Any other field count uses the
                                        // longer layout in the else branch, which adds e-mail and
                                        // web address, moves the tax type to column 9 and the
                                        // chart number to column 10, and has the period with years
                                        // in column 11.
                                        if (Fundstellen.Length == 12)
                                        {
                                            try
                                            {
                                                mandantenstamm.Jahr = Jahr;
                                                // Quotes are stripped from every field, and column 0
                                                // is used both as the short name and as the full
                                                // name.
                                                mandantenstamm.Kurzbezeichnung = Fundstellen[0].Replace("\"", "");
                                                mandantenstamm.Name1 = Fundstellen[0].Replace("\"", "");
                                                mandantenstamm.Strasse = Fundstellen[1].Replace("\"", "");
                                                mandantenstamm.Plz = Fundstellen[2].Replace("\"", "");
                                                mandantenstamm.Ort = Fundstellen[3].Replace("\"", "");
                                                mandantenstamm.Telefon1 = Fundstellen[5].Replace("\"", "");
                                                mandantenstamm.Fax = Fundstellen[6].Replace("\"", "");
                                                // The euro sign is replaced by EUR, so the currency
                                                // ends up as a three-letter code.
                                                mandantenstamm.Hauswaehrung = Fundstellen[7].Replace("\"", "").Replace("€", "EUR");
                                                mandantenstamm.VersteuerungsArt = Fundstellen[8].Replace("\"", "");
                                                // Only these two exact German terms are mapped, to
                                                // ist and soll. Any other text, including a
                                                // different spelling or case, becomes unbekannt.
                                                if (mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                                    mandantenstamm.VersteuerungsArt = "ist";
                                                else if (mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich")
                                                    mandantenstamm.VersteuerungsArt = "soll";
                                                else
                                                    mandantenstamm.VersteuerungsArt = "unbekannt";


                                                // Column 10 holds the period as two dd.mm. parts
                                                // joined by a hyphen. After the split and the
                                                // removal of spaces, characters 0–1 of each part
                                                // give the day and characters 3–4 give the month.
                                                // The year of both the start and the end is the
                                                // file-name year, and each full date is built as
                                                // day.month.year.
                                                string[] Datenspalte_11 = Fundstellen[10].Replace("\"", "").Split('-');

                                                mandantenstamm.WjBeginnTag = Datenspalte_11[0].Replace(" ", "").Substring(0, 2);
                                                mandantenstamm.WjBeginnMonat = Datenspalte_11[0].Replace(" ", "").Substring(3, 2);
                                                mandantenstamm.WjBeginnJahr = Jahr;
                                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                                mandantenstamm.WjEndeTag = Datenspalte_11[1].Replace(" ", "").Substring(0, 2);
                                                mandantenstamm.WjEndeMonat = Datenspalte_11[1].Replace(" ", "").Substring(3, 2);
                                                mandantenstamm.WjEndeJahr = Jahr;
                                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;

                                            }
                                            catch (Exception ex)
                                            {
                                                // If the shorter layout throws, for example because
                                                // a period part is shorter than five characters
                                                // after removing spaces or has no hyphen, the same
                                                // line is read again with the longer layout's column
                                                // positions. The fiscal period then comes from
                                                // column 11.
                                                mandantenstamm.Jahr = Jahr;
                                                mandantenstamm.Kurzbezeichnung = Fundstellen[0].Replace("\"", "");
                                                mandantenstamm.Name1 = Fundstellen[0].Replace("\"", "");
                                                mandantenstamm.Strasse = Fundstellen[1].Replace("\"", "");
                                                mandantenstamm.Plz = Fundstellen[2].Replace("\"", "");
                                                mandantenstamm.Ort = Fundstellen[3].Replace("\"", "");
                                                mandantenstamm.Telefon1 = Fundstellen[4].Replace("\"", "");
                                                mandantenstamm.Fax = Fundstellen[5].Replace("\"", "");
                                                mandantenstamm.Email = Fundstellen[6].Replace("\"", "");
                                                mandantenstamm.Url = Fundstellen[7].Replace("\"", "");
                                                mandantenstamm.Hauswaehrung = Fundstellen[8].Replace("\"", "").Replace("€", "EUR");
                                                mandantenstamm.VersteuerungsArt = Fundstellen[9].Replace("\"", "");
                                                if (mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                                    mandantenstamm.VersteuerungsArt = "ist";
                                                else if (mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich")
                                                    mandantenstamm.VersteuerungsArt = "soll";
                                                else
                                                    mandantenstamm.VersteuerungsArt = "unbekannt";

                                                // Column 11 is read as dd.mm.yy - dd.mm.yy, in the
                                                // same way as in the longer layout below. The
                                                // two-digit years get 20 in front.
                                                string[] Datenspalte_12 = Fundstellen[11].Replace("\"", "").Split('-');


                                                string[] Datenspalte_12_Beginn = Datenspalte_12[0].Split('.');

                                                mandantenstamm.WjBeginnTag = Datenspalte_12_Beginn[0].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjBeginnMonat = Datenspalte_12_Beginn[1].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjBeginnJahr = Datenspalte_12_Beginn[2].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjBeginnJahr = "20" + mandantenstamm.WjBeginnJahr;
                                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;


                                                string[] Datenspalte_12_Ende = Datenspalte_12[1].Split('.');
                                                mandantenstamm.WjEndeTag = Datenspalte_12_Ende[0].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjEndeMonat = Datenspalte_12_Ende[1].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjEndeJahr = Datenspalte_12_Ende[2].Replace(" ", "").TrimStart();
                                                mandantenstamm.WjEndeJahr = "20" + mandantenstamm.WjEndeJahr;

                                                // The client year becomes the start year of the
                                                // period, so in this branch it no longer depends on
                                                // the file name.
                                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;


                                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                            }

                                        }
                                        else
                                        {
                                            mandantenstamm.Jahr = Jahr;
                                            mandantenstamm.Kurzbezeichnung = Fundstellen[0].Replace("\"", "");
                                            mandantenstamm.Name1 = Fundstellen[0].Replace("\"", "");
                                            mandantenstamm.Strasse = Fundstellen[1].Replace("\"", "");
                                            mandantenstamm.Plz = Fundstellen[2].Replace("\"", "");
                                            mandantenstamm.Ort = Fundstellen[3].Replace("\"", "");
                                            mandantenstamm.Telefon1 = Fundstellen[4].Replace("\"", "");
                                            mandantenstamm.Fax = Fundstellen[5].Replace("\"", "");
                                            mandantenstamm.Email = Fundstellen[6].Replace("\"", "");
                                            mandantenstamm.Url = Fundstellen[7].Replace("\"", "");
                                            mandantenstamm.Hauswaehrung = Fundstellen[8].Replace("\"", "").Replace("€", "EUR");
                                            mandantenstamm.VersteuerungsArt = Fundstellen[9].Replace("\"", "");
                                            if (mandantenstamm.VersteuerungsArt == "Einnahmen-Überschussrechnung")
                                                mandantenstamm.VersteuerungsArt = "ist";
                                            else if (mandantenstamm.VersteuerungsArt == "Betriebsvermögensvergleich")
                                                mandantenstamm.VersteuerungsArt = "soll";
                                            else
                                                mandantenstamm.VersteuerungsArt = "unbekannt";

                                            try
                                            {
                                                // The chart number is taken from characters 4 and 5
                                                // of column 10 and turned into an integer, which
                                                // drops a leading zero: characters 04 are stored as
                                                // 4. Text shorter than six characters or non-digits
                                                // there throw, and the catch then leaves SKR empty
                                                // and marks its source as unbekannt instead of
                                                // angeliefert.
                                                mandantenstamm.SKR = Convert.ToInt32(Fundstellen[10].Replace("\"", "").Substring(4, 2)).ToString();
                                                mandantenstamm.SkrArt = "angeliefert";
                                            }
                                            catch (Exception ex)
                                            {
                                                mandantenstamm.SKR = string.Empty;
                                                mandantenstamm.SkrArt = "unbekannt";
                                            }

                                            // The period text dd.mm.yy - dd.mm.yy is split at the
                                            // hyphen and then at the dots, giving day, month and a
                                            // two-digit year. Spaces are removed and 20 is put in
                                            // front of the year, so yy 21 becomes 2021, and the
                                            // end date is built the same way.
                                            string[] Datenspalte_12 = Fundstellen[11].Replace("\"", "").Split('-');

                                            string[] Datenspalte_12_Beginn = Datenspalte_12[0].Split('.');

                                            mandantenstamm.WjBeginnTag = Datenspalte_12_Beginn[0].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjBeginnMonat = Datenspalte_12_Beginn[1].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjBeginnJahr = Datenspalte_12_Beginn[2].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjBeginnJahr = "20" + mandantenstamm.WjBeginnJahr;
                                            mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;


                                            string[] Datenspalte_12_Ende = Datenspalte_12[1].Split('.');
                                            mandantenstamm.WjEndeTag = Datenspalte_12_Ende[0].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjEndeMonat = Datenspalte_12_Ende[1].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjEndeJahr = Datenspalte_12_Ende[2].Replace(" ", "").TrimStart();
                                            mandantenstamm.WjEndeJahr = "20" + mandantenstamm.WjEndeJahr;

                                            // As in the shorter layout's fallback, the client year
                                            // is the start year of the period and no longer the
                                            // file-name year.
                                            mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                            mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                        }

                                        // Only the second line of a company file reaches this
                                        // point, so PathOriginalFibu is the folder of the last
                                        // company file that had such a line.
                                        mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                                        // Stores the bare class name: NameDerKlasse returns the
                                        // namespace-qualified type name, and only the part after
                                        // the last dot is kept.
                                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                    }

                                }

                            }

                        }
                        catch (Exception ex)
                        {
                            // Any error while reading company files shows the message and replaces
                            // the record with a new, empty Mandantenstamm. The chart search below
                            // and the final return then work on that blank object, so values
                            // already read are lost.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); mandantenstamm = new Mandantenstamm();
                        }


                        try
                        {
                            var listReturnFile_Kontenplan = new List<string>();
                            // Only the first ktpl_bp*.txt file found is read. Each search loop
                            // below walks the chart rows in order and stops at the first row whose
                            // label column starts with a given lower-case text. It takes column 0
                            // of that row as the account number.
                            listReturnFile_Kontenplan = Directory.EnumerateFiles(PathZeitraum, "ktpl_bp" + "*.txt".ToLower(), SearchOption.AllDirectories).ToList();

                            List<string> ListForderungen = new List<string>();

                            if (listReturnFile_Kontenplan.Count > 0)
                            {
                                // Waehrung and Betrag are only column indexes: 1 for the label
                                // text and 0 for the account number.
                                int Waehrung = 1;
                                int Betrag = 0;


                                string Bank = string.Empty;
                                string Forderungen = string.Empty;
                                string Gewinn = string.Empty;
                                string Kasse = string.Empty;
                                string Eigen = string.Empty;
                                string VSt = string.Empty;
                                string Verbindlichkeiten = string.Empty;



                                ListForderungen = File.ReadAllLines(listReturnFile_Kontenplan[0], encoding).ToList();

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);


                                    // Quotes are removed and the label is lower-cased before
                                    // StartsWith, so the search ignores case. Any label that
                                    // begins with bank matches, and the header row is tested like
                                    // any other row.
                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        Bank = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        // Convert.ToInt64 removes leading zeros, so 01200 becomes
                                        // 1200. A non-numeric column 0 throws instead, and the
                                        // empty catch at the end then skips every later search and
                                        // the SkrParameter call.
                                        Bank = Convert.ToString(Convert.ToInt64(Bank));
                                        break;
                                    }
                                }

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);


                                    // This loop and the following ones work the same way:
                                    // forderungen aus fills Forderungen, transit fills Gewinn,
                                    // kasse fills Kasse, edv fills VSt, saldenvortrag sachkonten
                                    // fills Eigen and verbindlichkeiten aus fills
                                    // Verbindlichkeiten. A label that never occurs leaves its
                                    // variable empty when it is passed on.
                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                                    {
                                        Forderungen = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        Forderungen = Convert.ToString(Convert.ToInt64(Forderungen));
                                        break;
                                    }
                                }

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);


                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("transit"))
                                    {
                                        Gewinn = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        Gewinn = Convert.ToString(Convert.ToInt64(Gewinn));
                                        break;
                                    }
                                }

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);

                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        Kasse = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                        break;
                                    }

                                }

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);

                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        VSt = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        VSt = Convert.ToString(Convert.ToInt64(VSt));
                                        break;
                                    }
                                }

                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);

                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                                    {
                                        Eigen = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        Eigen = Convert.ToString(Convert.ToInt64(Eigen));
                                        break;
                                    }
                                }


                                for (int ii = 0; ii < ListForderungen.Count; ii++)
                                {
                                    var fundstellenSPlitten = ListForderungen[ii].Split('\t');
                                    var FundstellenWaehrung = fundstellenSPlitten.ElementAt(Waehrung);

                                    if (FundstellenWaehrung.Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                                    {
                                        Verbindlichkeiten = fundstellenSPlitten.ElementAt(Betrag).Replace("\"", string.Empty);
                                        Verbindlichkeiten = Convert.ToString(Convert.ToInt64(Verbindlichkeiten));
                                        break;
                                    }
                                }


                                mandantenstamm.SkrParameter(mandantenstamm, Bank, Forderungen, Gewinn, Kasse, VSt, Eigen, Verbindlichkeiten);
                                // The personal-account length is the general-ledger length plus
                                // one, for example 4 gives 5. Both lengths are then marked with
                                // how they were found: ermittelt, and Sachkonten +1.
                                int laengepersonenkonten = Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1;
                                mandantenstamm.LaengePersonenkonten = Convert.ToString(laengepersonenkonten);

                                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                                mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";
                            }

                            listReturnFile_Kontenplan.Clear();
                            ListForderungen.Clear();
                        }
                        catch (Exception ex)
                        {
                        }
                    }
                }
            }

            // This runs on every path that reaches the end, including a rejected folder whose
            // ErrorResult was not OK. When any dtb_mandant2.csv exists below the folder,
            // MandantenstammGespeichert receives the record and the list of matches. A
            // PathZeitraum that does not exist makes EnumerateFiles throw here, outside any catch.
            var listReturnFile_Mandant = new List<string>();
            listReturnFile_Mandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();


            if (listReturnFile_Mandant.Count > 0)
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, listReturnFile_Mandant);


            Mandantenstamm.Add(mandantenstamm);
            return Mandantenstamm;
        }


        #region IMPORT

   

        /// <summary>
        /// Ermittelt die einzelnen Jahre wenn mehrere vorhanden sind
        /// </summary>
        /// <param name="PathZeitraum"></param>
        /// <param name="mandantenstamm"></param>
        private void AufteilungWirtschaftsJahre(string PathZeitraum, Mandantenstamm mandantenstamm)
        {
            // Counts the journal files jour_bp*.txt below PathZeitraum and, when there is more
            // than one, asks whether to split. Yes copies each year's files into a folder named
            // after the year, placed next to the journal's folder. Both Yes and No set Result to
            // false. With zero or one journal nothing is copied and Result stays as the caller set
            // it.
            List<string> ListMandantenstamm_Export = new List<string>();

            var listFiles = Directory.EnumerateFiles(PathZeitraum, "*.*", SearchOption.AllDirectories).ToList();

            Dictionary<string, string> dict = new Dictionary<string, string>();

            var listJahre = new List<string>();
            var ListFileInfos = new List<FileInfo>();

            FileInfo fileinfo;

            var filesInfo = new List<FileInfo>();
            var listeahrjour = new List<FileInfo>();


            dict.Clear();
            listeahrjour.Clear();



            foreach (var item in listFiles)
            {
                fileinfo = new FileInfo(item);

                if (fileinfo.FullName.Contains("DLS") || fileinfo.FullName.Contains("AFA") || fileinfo.FullName.Contains("Anla"))
                { }
                else
                    ListFileInfos.Add(fileinfo);
            }

            // Journal names containing -konvertiert are left out, so each remaining journal stands
            // for one year. For example, jour_bp2020.txt and jour_bp2021.txt give a count of 2 and
            // trigger the question.
            foreach (var item in Directory.GetFiles(PathZeitraum, "jour_bp" + "*.txt".ToLower(), SearchOption.AllDirectories))
            {
                fileinfo = new FileInfo(item);
                if (fileinfo.Name.Contains(@"-konvertiert"))
                { }
                else
                    listeahrjour.Add(fileinfo);
            }

            if (listeahrjour.Count > 1)
            {
                // The dialog offers only Yes and No; No ends without copying anything.
                switch (MessageBox.Show("Es wurden " + listeahrjour.Count.ToString() + " Jahre gefunden. Sollen die Jahre in neue Ordner aufgeteilt werden?" + "\r\n\r\n" + "Ja = Jahre werden aufgeteilt" + "\r\n\r\n" + "Nein = Abbruch der Konvertierung", "Lexware", MessageBoxButtons.YesNo, MessageBoxIcon.Information))
                {
                    case DialogResult.Yes:
                        {
                            try
                            {
                                //Aufteilung der .txt in entsprechende Ordner mi JahresdIR
                                listJahre.Clear();

                                FileInfo fileInfo;
                                string Lexware_Dir;
                                string Pfad_parent_Dir;

                                string[] Teilung_Lexware_Dir;
                                string jahr;
                                string pfad_Jahr;


                                // Each journal gets its own pass: the year is taken from its name,
                                // the year folder is created if needed, and the matching files
                                // from the journal's folder are copied into it.
                                for (int ii = 0; ii <= listeahrjour.Count - 1; ii++)
                                {
                                    fileInfo = new FileInfo(listeahrjour[ii].ToString());
                                    Lexware_Dir = fileInfo.DirectoryName;
                                    Pfad_parent_Dir = fileInfo.Directory.Parent.FullName;

                                    Teilung_Lexware_Dir = Lexware_Dir.Split('\\');
                                    // The year is the part after the first underscore without bp
                                    // and .txt: jour_bp2021.txt gives bp2021.txt and then 2021.
                                    // The target folder is that year below the parent of the
                                    // journal's folder, so Root\Daten\jour_bp2021.txt gives
                                    // Root\2021.
                                    jahr = fileInfo.Name.Split('_')[1].Replace("bp", "").Replace(".txt", "");
                                    pfad_Jahr = Path.Combine(Pfad_parent_Dir, jahr);

                                    listJahre.Add(pfad_Jahr); // wg Rückwärtslesen


                                    // An existing year folder is reused; CreateDirectory only runs
                                    // when the folder is missing.
                                    if (!Directory.Exists(pfad_Jahr))
                                        Directory.CreateDirectory(pfad_Jahr);

                                    Cursor.Current = Cursors.WaitCursor;
                                    filesInfo.Clear();

                                    // Lists every file below the journal's folder, subfolders
                                    // included. It keeps names containing the year text, any path
                                    // containing index.xml and names ending in .pdf. PDFs and
                                    // index files are therefore copied into every year folder,
                                    // while a file such as sald_bp2021.txt goes only to 2021.
                                    foreach (var item in Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(Lexware_Dir, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*"))
                                    {
                                        fileInfo = new FileInfo(item);

                                        if (fileInfo.Name.Contains(jahr) || fileInfo.FullName.ToLower().Contains("index.xml") || fileInfo.Name.EndsWith(".pdf"))
                                            filesInfo.Add(fileInfo);
                                    }

                                    for (int jj = 0; jj <= filesInfo.Count - 1; jj++)
                                    {
                                        fileInfo = new FileInfo(filesInfo[jj].ToString());

                                        var filename = fileInfo.Name;

                                        try
                                        {
                                            // Files are copied flat into the year folder under
                                            // their own name with overwrite on. Two files with the
                                            // same name from different subfolders leave only the
                                            // one copied last. A failing copy is reported and the
                                            // loop goes on with the next file.
                                            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(filesInfo[jj].ToString(), Path.Combine(pfad_Jahr, filename), true);
                                        }
                                        catch (Exception ex)
                                        {
                                            MessageBox.Show(ex.Message, "Aufteilung Wirtschaftsjahre Lexware", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        }
                                    }

                                    Cursor.Current = Cursors.Default;
                                }

                                listJahre.Reverse();
                            }
                            catch (Exception ex)
                            {
                                // An error outside a single copy, such as a journal whose folder
                                // has no parent, is reported once and stops the remaining years.
                                MessageBox.Show(ex.Message, "Aufteilung Wirtschaftsjahre Lexware", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }

                            // Result is false after Yes as well, even when every copy succeeded,
                            // so the caller does not go on converting the mixed folder.
                            mandantenstamm.Result = false;

                            break;
                        }

                    case DialogResult.No:
                        mandantenstamm.Result = false;
                        break;
                }
            }
        }



        #region DatenEinlesen

        /// <summary>
        /// Converts one fiscal year. It finds the year's chart, journal and balance list below
        /// Path_Import and the asset lists below the journal's parent folder, then calls the
        /// converters. The year is DateTime.Parse(faktoren.Wj_Beginn).Year, so a start date in 2021
        /// selects ktpl_bp2021, jour_bp2021 and sald_bp2021. The order is fixed: balance accounts,
        /// chart, postings, balances, and then the five asset steps.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            List<string> listeAnlagenInventar_org = new List<string>();
            List<string> listeAnlagenSpiegel_org = new List<string>();
            List<string> listeAnlagenAbgang_org = new List<string>();

            string path_Konten_Lexware = string.Empty;
            string path_Buchungen_Lexware = string.Empty;
            string path_Saldenliste_Lexware = string.Empty;
            string pfad_Anlagenbuchhaltung_Lexware = string.Empty;


            string pfad_Anlagenspiegel_org = string.Empty;
            string pfad_Anlagenabgang_org = string.Empty;



            // All text files below Path_Import are considered, and names containing -konvertiert
            // are skipped. If several files match one pattern, the last one enumerated is used. A
            // chart file named ktpl_bp.txt without a year is accepted as well.
            var listeFiles = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories);

            foreach (var file in listeFiles)
            {
                FileInfo fileinfo = new FileInfo(file);
                var Filename = fileinfo.Name.ToLower();

                if (Filename.Contains(@"-konvertiert"))
                    continue;

                if (Filename.Contains("ktpl_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()) | Filename.Contains(("ktpl_bp.txt").ToLower()))
                {
                    // The chart path is only kept when debtors, creditors or general-ledger
                    // accounts are selected; without it Konten is never called.
                    if (faktoren.Chk_Debitoren == true | faktoren.Chk_Kreditoren == true | faktoren.Chk_Sachkonten == true)
                        path_Konten_Lexware = fileinfo.FullName;
                }
                else if (Filename.Contains("jour_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    if (faktoren.Chk_Buchungen == true)
                    {
                        path_Buchungen_Lexware = fileinfo.FullName;

                        // Belege_Ermitteln runs once for every matching journal file, before any
                        // posting is read.
                        if (faktoren.Dokumente_Aufbereiten == true)
                            thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                    }
                }
                else if (Filename.Contains("sald_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    if (faktoren.Chk_Saldenlisten == true)
                        path_Saldenliste_Lexware = fileinfo.FullName;
                }
            }

            // The parent of the folder of the file named jour_bp plus the year plus .txt is where
            // the asset lists are searched, so they may lie beside the journal's folder as well as
            // inside it. Without such a file below Path_Import no asset list is read.
            var listeJournal = Directory.EnumerateFiles(faktoren.Path_Import, "jour_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString() + @".txt".ToLower(), SearchOption.AllDirectories).ToList();
            var listeFiles2 = new List<string>();

            if (listeJournal.Count > 0)
            {
                var fileInfo1 = new FileInfo(listeJournal[0]);
                string pfad_Jahr2 = fileInfo1.Directory.Parent.FullName;
                listeFiles2 = Directory.EnumerateFiles(pfad_Jahr2, "*.txt".ToLower(), SearchOption.AllDirectories).ToList();
            }

            foreach (var file in listeFiles2)
            {
                FileInfo fileinfo = new FileInfo(file);
                var Filename = fileinfo.Name.ToLower();



                // Each asset list is read completely into memory as raw lines. A read error is
                // reported and leaves that list empty while the path variable stays set, so the
                // asset steps still run with no data from that file.
                if (Filename.Contains("listeas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    pfad_Anlagenbuchhaltung_Lexware = fileinfo.FullName;

                    try
                    {
                        listeAnlagenInventar_org = File.ReadAllLines(pfad_Anlagenbuchhaltung_Lexware, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Inventarstamm", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    continue;
                }
                else if (Filename.Contains("spiegeas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    pfad_Anlagenspiegel_org = fileinfo.FullName;

                    try
                    {
                        listeAnlagenSpiegel_org = File.ReadAllLines(pfad_Anlagenspiegel_org, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Anlagenspiegel", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    continue;
                }
                else if (Filename.Contains("abgangas_bp" + DateTime.Parse(faktoren.Wj_Beginn).Year.ToString().ToLower()))
                {
                    pfad_Anlagenabgang_org = fileinfo.FullName;

                    try
                    {
                        listeAnlagenAbgang_org = File.ReadAllLines(pfad_Anlagenabgang_org, encoding).ToList();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Import Anlagenabgang", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }

            //
            // Beginn des Imports für FiBu-IMPORT
            //
            if (!string.IsNullOrEmpty(path_Saldenliste_Lexware))
                EinzelneKonten(path_Saldenliste_Lexware, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Konten relies on the dictionary EinzelneKonten has just filled, so with a balance
            // list only the accounts listed there are imported. Without a balance list,
            // Dict_Konten_Einzeln keeps whatever an earlier call on this instance left in it.
            if (!string.IsNullOrEmpty(path_Konten_Lexware))
                Konten(path_Konten_Lexware, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Aufbereitung_Buchungssatz chooses the posting source: 0 reads single postings from
            // the journal, and 1 builds summary postings from the balance list. Any other value
            // creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchungen_Lexware))
                    Buchungen(path_Buchungen_Lexware, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(path_Saldenliste_Lexware))
                    Buchungen_Saldenliste(path_Saldenliste_Lexware, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }


            // Balances run after Konten, so Dict_Beschriftungen already holds the labels. A
            // missing balance list only produces an error message, and the asset steps still
            // follow.
            if (!string.IsNullOrEmpty(path_Saldenliste_Lexware))
                Saldenliste(path_Saldenliste_Lexware, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            else
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);


            //
            // Beginn des Imports für Anlagenbuchbuchhaltung
            //
            if (!string.IsNullOrEmpty(pfad_Anlagenbuchhaltung_Lexware))
            {
                // Each of the five asset steps parses the same inventory lines again and looks up
                // its own mirror values, so one broken row can raise an error prompt in every
                // step. Cancel in one step ends only that step.
                if (faktoren.Chk_Anlagenbuchhaltung == true)
                {
                    AnlagenbuchhaltungStamm(listeAnlagenInventar_org, listeAnlagenSpiegel_org, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAfa(listeAnlagenInventar_org, listeAnlagenSpiegel_org, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungZugang(listeAnlagenInventar_org, listeAnlagenSpiegel_org, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungAbgang(listeAnlagenInventar_org, listeAnlagenSpiegel_org, listeAnlagenAbgang_org, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    AnlagenbuchhaltungBewegungSumme(listeAnlagenInventar_org, listeAnlagenSpiegel_org, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
        }


        /// <summary>
        /// Ermittelt die Konten aus der Saldenliste und merkt sich deren Umschlüsselung
        /// </summary>
        /// <param name="path">Pfad zum sald_bpYYYY.txt</param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void EinzelneKonten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // A new dictionary replaces the old one, so only accounts of the current balance list
            // are remembered. Each data row gives its old account from column 0 and the converted
            // number; the first occurrence of an old account wins and later duplicates are
            // ignored.
            Dict_Konten_Einzeln = new Dictionary<string, string>();
            var listKonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Datenzeile_Buchung = 0;


            foreach (var FundstellenProKonto in listKonten.Skip(1))
            {
                Saldo saldo = new Saldo();

                try
                {
                    saldo.AltKonto = FundstellenProKonto[0].Replace("\"", "");

                    double Wert_Konto;
                    // A numeric old account is normalised through double, so 01200 becomes 1200
                    // and the keys match the numbers Konten builds the same way.
                    if (double.TryParse(saldo.AltKonto, out Wert_Konto))
                        saldo.AltKonto = Wert_Konto.ToString();

                    // Convert.ToInt64 throws on a non-numeric old account and hands the row to
                    // Saldo.ErrorResult. The converter result may contain a dot with a sub-account
                    // part, as in 1200.5, and only the part before the dot is kept.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    string[] splitPunkt = saldo.KONTO.Split('.');
                    if (splitPunkt.Length > 1)
                        saldo.KONTO = splitPunkt[0];

                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                    //Wenn Konten gedoppelt sind, einfach nur eins nehmen
                    if (!Dict_Konten_Einzeln.ContainsKey(saldo.AltKonto))
                        Dict_Konten_Einzeln.Add(saldo.AltKonto, saldo.KONTO);
                }
                catch (Exception ex)
                {
                    // ErrorResult decides between skipping the row (OK) and ending the scan;
                    // entries stored before the end stay in the dictionary.
                    if (saldo.ErrorResult(ex, Datenzeile_Buchung).ToString() == "OK")
                        continue;

                    else
                        break;
                }
            }

            listKonten.Clear();
        }

        /// <summary>
        /// Importiert die Lexware-Konten in die Voyager 11
        /// </summary>
        /// <param name="path">Pfad  zum ktpl_bpYYYY.txt</param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Konten(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads the chart of accounts, with the account in column 0 and the label in column 1.
            // It sorts every row into general-ledger accounts, sub-accounts, debtors or creditors
            // of the import. When Dict_Konten_Einzeln has entries, chart rows missing from it are
            // skipped without notice; when it is empty, every row is converted. The class is
            // chosen from the old number times Multiplikator_Sachkonten, compared with the new
            // ranges.
            var listKonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Datenzeile_Buchung = 0;

            foreach (var FundstellenProKonto in listKonten.Skip(1))
            {
                // New objects are created for every row; which of them is stored depends on the
                // range test further down.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                Datenzeile_Buchung = Datenzeile_Buchung + 1;

                try
                {
                    // Every account gets the fiscal-year start as posting date and the new client
                    // number. The personal-account object is prepared in the same way in case the
                    // row turns out to be a debtor or creditor.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    sachkonto.AltKonto = FundstellenProKonto[0].Replace("\"", "");

                    double Wert_Konto;
                    // The account is normalised the same way as in EinzelneKonten, so the
                    // ContainsKey test below compares equal forms, such as 1200 for 01200.
                    if (double.TryParse(sachkonto.AltKonto, out Wert_Konto))
                        sachkonto.AltKonto = Wert_Konto.ToString();


                    //Listung von Einzeln -Konten
                    if (Dict_Konten_Einzeln.Count > 0)
                    {
                        if (Dict_Konten_Einzeln.ContainsKey(sachkonto.AltKonto))
                        {
                            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            sachkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                            sachkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");

                            // A converted number with a dot is split into main account and
                            // sub-account. For 1200.5, the account becomes 1200 and the Unterkonto
                            // receives sub-account 5 with the label. The main account's labels are
                            // then cleared, so the label belongs to the sub-account only.
                            string[] splitPunkt = sachkonto.KONTO.Split('.');

                            if (splitPunkt.Length > 1)
                            {
                                sachkonto.KONTO = splitPunkt[0];
                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitPunkt[1], sachkonto.BEZEICHNUNG, splitPunkt[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }

                            // A converted account that is not numeric cannot be extended. Without
                            // a chart change it is marked rejected and listed for the user; with a
                            // chart change it is dropped. In both cases the row produces nothing
                            // else.
                            double wertSachkonto;
                            if (double.TryParse(sachkonto.KONTO, out wertSachkonto))
                                sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                            else
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    //Konto soll hier verworfen werden, da ein durch Mapping kein Klartext auftaucht.
                                    continue;
                                }
                            }

                            // Only the first label per converted account is stored. After a
                            // sub-account split that label is empty.
                            if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
                                Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);

                            //
                            // Liste Sachkonten
                            //
                            if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                            {
                                sachkonto.TypKonto = "S";
                                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                                // A sub-account is stored only together with a general-ledger
                                // account, and only when its SATZARTUKTO is UK.
                                if (unterkonto.SATZARTUKTO == "UK")
                                    thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                            //
                            // Liste Personenkonten
                            //

                            //Debitoren
                            else if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten
                                 && Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                            {
                                personenkonto.AltKonto = sachkonto.AltKonto;

                                double Wert_Konto_2;
                                if (double.TryParse(personenkonto.AltKonto, out Wert_Konto_2))
                                    personenkonto.AltKonto = Wert_Konto_2.ToString();

                                // Personal accounts use their own converter. With
                                // Multiplikator_Personenkonten above 1 the result is multiplied,
                                // so 10001 times 10 gives 100010.
                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                    personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();

                                // In this branch, a converted debtor outside the new debtor range
                                // asks the user. OK lists it for the user and goes on with the
                                // next row; any other answer leaves the method at once and skips
                                // the sorting at the end.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }
                                    else
                                        return;
                                }

                                // Labels are set only after the range test has passed, and the
                                // debtor is then stored with type D.
                                personenkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                                personenkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");
                                personenkonto.TypKonto = "D";
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            }

                            //Kreditoren
                            else
                            {
                                personenkonto.AltKonto = sachkonto.AltKonto;

                                double Wert_Konto_3;
                                if (double.TryParse(personenkonto.AltKonto, out Wert_Konto_3))
                                    personenkonto.AltKonto = Wert_Konto_3.ToString();

                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                    personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();


                                // This is the same range test for creditors against the new
                                // creditor range, with the same choice between OK and leaving the
                                // method.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }
                                    else
                                        return;
                                }

                                personenkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                                personenkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");
                                personenkonto.TypKonto = "K";
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                            }
                        }
                    }
                    //
                    // Beginn ganz normal die Sachkonten konvertieren
                    //
                    else
                    {
                        // When no balance list narrowed the accounts, every chart row is converted
                        // the same way as above. In this branch debtors and creditors are stored
                        // without the range test and its prompt.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        sachkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");

                        string[] splitPunkt = sachkonto.KONTO.Split('.');

                        if (splitPunkt.Length > 1)
                        {
                            sachkonto.KONTO = splitPunkt[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitPunkt[1], sachkonto.BEZEICHNUNG, splitPunkt[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        double wertSachkonto;
                        if (double.TryParse(sachkonto.KONTO, out wertSachkonto))
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        else
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv == true)
                            {
                                //Konto soll hier verworfen werden, da ein durch Mapping kein Klartext auftaucht.
                                continue;
                            }
                        }

                        if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
                            Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);

                        //
                        // Liste Sachkonten
                        //

                        if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            sachkonto.TypKonto = "S";
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                            if (unterkonto.SATZARTUKTO == "UK")
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                        //
                        // Liste Personenkonten
                        //

                        //Debitoren
                        else if (Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten > faktoren.Neu_Skr_Bis_Sachkonten
                             && Convert.ToInt64(sachkonto.AltKonto) * faktoren.Multiplikator_Sachkonten < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            personenkonto.AltKonto = sachkonto.AltKonto;

                            double Wert_Konto_2;
                            if (double.TryParse(personenkonto.AltKonto, out Wert_Konto_2))
                                personenkonto.AltKonto = Wert_Konto_2.ToString();

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                                personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();

                            personenkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");
                            personenkonto.TypKonto = "D";
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                        }
                        //Kreditoren
                        else
                        {
                            personenkonto.AltKonto = sachkonto.AltKonto;

                            double Wert_Konto_3;
                            if (double.TryParse(personenkonto.AltKonto, out Wert_Konto_3))
                                personenkonto.AltKonto = Wert_Konto_3.ToString();

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                                personenkonto.KONTO = (Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten).ToString();

                            personenkonto.KURZBEZ = FundstellenProKonto[1].Replace("\"", "");
                            personenkonto.BEZEICHNUNG = FundstellenProKonto[1].Replace("\"", "");
                            personenkonto.TypKonto = "K";
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult chooses between continuing with the next row and leaving the
                    // method; leaving skips the sorting below.
                    if (sachkonto.ErrorResult(ex, Datenzeile_Buchung).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // The general-ledger list is sorted by the numeric account, which throws if any stored
            // KONTO is not numeric. Distinct then keeps one entry per equal Sachkonto, as defined
            // by that type's equality. Sorting covers the whole list, including entries added
            // before this call.
            var o_ListSachkonto = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = o_ListSachkonto.ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            // Sub-accounts are sorted by their main account but are not de-duplicated.
            var o_ListUnterkonto = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
            thirdPartyProvidersImport.ListeStammUnterkonten = o_ListUnterkonto.ToList();
        }

        /// <summary>
        /// Turns each journal row after the header into a posting, plus up to two extra postings
        /// when the row has extra account fields. Columns: 0 posting number, 3 document date, 4
        /// document number, 5 text, 6 amount, 7 account, 8 debit, 9 contra account, 10 credit, 11
        /// to 14 two extra account and amount pairs, 15 and 16 cost centres, 17 document link, 18
        /// fiscal month. Rejected accounts go to a hint list, and rows on skip accounts or with
        /// amount 0 are dropped.
        /// </summary>
        private void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listBuchungen = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Datenzeile_Buchung = 0;

            foreach (var FundstellenProBuchung in listBuchungen.Skip(1))
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // The counter counts every data row from 1, skipped rows included, so ErrorResult
                // can report the row position.
                Datenzeile_Buchung = Datenzeile_Buchung + 1;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    buchung.Buchungssatznummer = FundstellenProBuchung[0].Replace("\"", "");

                    {
                        // An empty account field is replaced by Neu_Skr_VerrechnungsKonto, and a
                        // numeric one is normalised through double, so 01200 becomes 1200.
                        buchung.AltKonto = FundstellenProBuchung[7].Replace("\"", "");
                        if (buchung.AltKonto == string.Empty)
                            buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        else
                        {
                            double Wert_Konto;
                            if (double.TryParse(buchung.AltKonto, out Wert_Konto))
                                buchung.AltKonto = Wert_Konto.ToString();
                        }
                    }


                    //
                    // ANFANG SKIPKONTEN
                    //
                    bool check;

                    double Wert_KontoOne;

                    // The skip test receives the whole-number form of a numeric account and the
                    // raw text otherwise. A true result drops the row before any other field is
                    // read.
                    if (double.TryParse(buchung.AltKonto, out Wert_KontoOne))
                        check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    else
                        check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);


                    if (check == true)
                        continue;
                    //
                    // ENDE SKIPKONTEN
                    //


                    //Hier wird KONTO als AltKonto übergeben
                    //Kontenrahmenkonvertierung
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();


                    // Ermitteln_Konto converts AltKonto and can flag the posting as rejected. A
                    // rejected posting is listed for the user and nothing else of the row is
                    // processed.
                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }


                    // The contra account from column 9 gets the same handling for empty and
                    // numeric values as the account.
                    buchung.AltGegenkonto = FundstellenProBuchung[9].Replace("\"", "");


                    if (buchung.AltGegenkonto == string.Empty)
                        buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    else
                    {
                        double Wert_Konto;
                        if (double.TryParse(buchung.AltGegenkonto, out Wert_Konto))
                            buchung.AltGegenkonto = Wert_Konto.ToString();
                    }

                    buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // Rows with a fiscal-month column take the booking date from that month
                    // through faktoren.BuchungsMonat, and the calendar month and year from the
                    // resulting date. The document date always comes from column 3.
                    if (FundstellenProBuchung.Length >= 18)
                    {
                        try
                        {
                            buchung.WjMonat = Convert.ToInt32(FundstellenProBuchung[18].Replace("\"", ""));
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            // The document date has a two-digit year: dd.mm.yy splits at the dots,
                            // and 20 is put in front of the year, so yy 21 becomes 2021.
                            string[] datum = FundstellenProBuchung[3].Replace("\"", "").Split('.');
                            string datumTag = datum[0];
                            string datumMonat = datum[1];
                            string datumJahr = datum[2];
                            buchung.BELEGDATUM = datumTag + "." + datumMonat + "." + "20" + datumJahr;
                        }
                        catch (Exception ex)
                        {
                            // If the month column cannot be read or used, the booking date equals
                            // the document date, and the fiscal month is that date's calendar
                            // month.
                            string[] datum2 = FundstellenProBuchung[3].Replace("\"", "").Split('.');
                            string datumTag = datum2[0];
                            string datumMonat = datum2[1];
                            string datumJahr = datum2[2];

                            buchung.BELEGDATUM = datumTag + "." + datumMonat + "." + "20" + datumJahr;
                            buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                            buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                    }
                    else
                    {
                        // Rows without the fiscal-month column take the same document-date rule as
                        // the fallback above.
                        string[] datum3 = FundstellenProBuchung[3].Replace("\"", "").Split('.');
                        string datumTag = datum3[0];
                        string datumMonat = datum3[1];
                        string datumJahr = datum3[2];
                        buchung.BELEGDATUM = datumTag + "." + datumMonat + "." + "20" + datumJahr;
                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                        buchung.WjMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month;
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }


                    // The document date must be a date that Convert.ToDateTime can read under the
                    // current culture; otherwise the row goes to the error prompt.
                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    buchung.BELEGNR = FundstellenProBuchung[4].Replace("\"", "");
                    // Semicolons are removed from the posting text.
                    buchung.BUCHUNGSTEXT = FundstellenProBuchung[5].Replace("\"", "").Replace(";", "");
                    // Column 6 is the posting amount, and columns 8 and 10 are the debit and
                    // credit amounts, with empty fields read as 0. All number conversions use the
                    // current culture's format.
                    buchung.BETRAG = Convert.ToDouble(FundstellenProBuchung[6].Replace("\"", ""));
                    {
                        if (String.IsNullOrEmpty(FundstellenProBuchung[8].Replace("\"", "")))
                            buchung.BetragSoll = 0;
                        else
                            buchung.BetragSoll = Convert.ToDouble(FundstellenProBuchung[8].Replace("\"", ""));

                        if (String.IsNullOrEmpty(FundstellenProBuchung[10].Replace("\"", "")))
                            buchung.BetragHaben = 0;
                        else
                            buchung.BetragHaben = Convert.ToDouble(FundstellenProBuchung[10].Replace("\"", ""));
                    }

                    // Zero amounts are dropped only after the accounts and dates are read, so a
                    // rejected account is still listed even when its amount is 0. No extra
                    // postings are built for such rows.
                    if (buchung.BETRAG == 0)
                        continue;

                    // Cost centre 1 comes from column 15. A numeric code is kept as both KOST1 and
                    // GKOST1, a non-numeric code becomes 99999 with an empty GKOST1, and an empty
                    // field leaves KOST1 empty.
                    if (String.IsNullOrEmpty(FundstellenProBuchung[15].Replace("\"", "")))
                    {
                        buchung.KOST1 = "";
                        buchung.GKOST1 = buchung.KOST2;
                    }
                    else
                    {
                        buchung.KOST1 = FundstellenProBuchung[15].Replace("\"", "");
                        buchung.GKOST1 = buchung.KOST1;
                        long kost1 = 0;
                        if (Int64.TryParse(buchung.KOST1, out kost1))
                        {
                            buchung.KOST1 = buchung.KOST1;
                            buchung.GKOST1 = buchung.KOST1;
                        }
                        else
                        {
                            buchung.KOST1 = "99999";
                            buchung.GKOST1 = "";
                        }
                    }

                    // Cost centre 2 from column 16 follows the same rule: a numeric code goes into
                    // both fields, a non-numeric one becomes 99999 with an empty GKOST2, and an
                    // empty field leaves both empty.
                    if (String.IsNullOrEmpty(FundstellenProBuchung[16].Replace("\"", "")))
                    {
                        buchung.KOST2 = "";
                        buchung.GKOST2 = buchung.KOST2;
                    }
                    else
                    {
                        buchung.KOST2 = FundstellenProBuchung[16].Replace("\"", "");
                        buchung.GKOST2 = buchung.KOST2; ;
                        long kost2 = 0;
                        if (Int64.TryParse(buchung.KOST2, out kost2))
                        {
                            buchung.KOST2 = buchung.KOST2;
                            buchung.GKOST2 = buchung.KOST2; ;
                        }
                        else
                        {
                            buchung.KOST2 = "99999";
                            buchung.GKOST2 = "";
                        }
                    }

                    // The cost-centre maps of the old chart are applied after the numeric check,
                    // so a non-numeric code is looked up as 99999. A hit overwrites both the code
                    // and its G field.
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                    {
                        buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                        buchung.GKOST1 = buchung.KOST1;
                    }
                    if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                    {
                        buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                        buchung.GKOST2 = buchung.KOST2;
                    }


                    // Column 11 holds an extra account, converted like a posting account, with any
                    // part after a dot cut off. Column 12 holds its amount. A value in column 11
                    // that is not a whole number throws and sends the row to the error prompt.
                    string ersatzKonto = "";
                    if (String.IsNullOrEmpty(FundstellenProBuchung[11].Replace("\"", "")) == false)
                    {
                        long ErsatzKontoKomma = Convert.ToInt64(FundstellenProBuchung[11].Replace("\"", ""));
                        ersatzKonto = ErsatzKontoKomma.ToString();

                        ersatzKonto = kontenrahmen_Alt.Konverter_Konto_Buchungen((ersatzKonto), faktoren.KrWechselAktiv);

                        string[] EKtofundstellen = ersatzKonto.Split('.');
                        if (EKtofundstellen.Length > 1)
                            ersatzKonto = EKtofundstellen[0];
                    }

                    string kontoEUR = "";
                    if (String.IsNullOrEmpty(FundstellenProBuchung[12].Replace("\"", "")) == false)
                        kontoEUR = FundstellenProBuchung[12].Replace("\"", "");

                    // Column 13 is a second extra account (kontoAUD), converted the same way;
                    // column 14 is its amount.
                    string kontoAUD = "";
                    if (String.IsNullOrEmpty(FundstellenProBuchung[13].Replace("\"", "")) == false)
                    {
                        long kontoAUDKomma = Convert.ToInt64(FundstellenProBuchung[13].Replace("\"", ""));
                        kontoAUD = kontoAUDKomma.ToString();

                        kontoAUD = kontoAUD = kontenrahmen_Alt.Konverter_Konto_Buchungen((kontoAUD), faktoren.KrWechselAktiv);
                        string[] EKtofundstellen = kontoAUD.Split('.');
                        if (EKtofundstellen.Length > 1)
                            kontoAUD = EKtofundstellen[0];
                    }

                    string kontoAUDEUR = "";
                    if (String.IsNullOrEmpty(FundstellenProBuchung[14].Replace("\"", "")) == false)
                        kontoAUDEUR = FundstellenProBuchung[14].Replace("\"", "");


                    // A document link is taken only when documents are prepared and the row
                    // reaches column 17. It is copied unchanged to BELEGLINK under the file-system
                    // option for two ZalvoVo values, or under either of the two other document
                    // options. With the file-system option and any other ZalvoVo, the link
                    // stays only in SuchstringBelegLink.
                    if (faktoren.Dokumente_Aufbereiten == true && FundstellenProBuchung.Length >= 18)
                    {
                        buchung.SuchstringBelegLink = FundstellenProBuchung[17].Replace("\"", "");

                        if (!string.IsNullOrEmpty(buchung.SuchstringBelegLink))
                        {
                            if (faktoren.Dokumente_Filesystem == 1)
                            {
                                if (faktoren.ZalvoVo.ToLower() == "addison")
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                else if (faktoren.ZalvoVo.ToLower() == "akte")
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                            }
                            else if (faktoren.Dokumente_SBA == 1)
                                buchung.BELEGLINK = buchung.SuchstringBelegLink;
                            else if (faktoren.Dokumente_Docuware == 1)
                                buchung.BELEGLINK = buchung.SuchstringBelegLink;
                        }
                    }


                    //Überprüfung ob Voreingestellte Konten (Vorträge) verwendet werden

                    buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchung.AltKonto), faktoren);
                    // Like the account check just above, this passes the old number through
                    // Convert.ToInt64, so an old account containing text throws here and the row
                    // goes to the error prompt.
                    buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchung.AltGegenkonto), faktoren);

                    //Änderung Sprint vom 15.03.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach
                        || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // A posting whose new account or contra account equals one of the
                        // carry-forward accounts Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or
                        // Neu_Skr_Sv_Kred gets BUCHUNGSSL 7 and its amount also as
                        // BetragSaldovortrag. Every other posting gets 4, and all three branches
                        // have the same effect.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb
                        || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred
                        || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                        buchung.BUCHUNGSSL = "4";


                    // The main posting is stored before the extra postings, so a later failure in
                    // this row leaves it in the list.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    #region Übernahme von Fremdwährung
                    //
                    // EUR Werte nicht ignorieren!!!
                    //
                    //
                    // EUR
                    //
                    if (!String.IsNullOrEmpty(ersatzKonto))
                    {
                        // The first extra posting is copied from the finished main posting and
                        // then changes account, amount and contra account. The account becomes the
                        // column 11 account with old number 0, and the amount comes from column
                        // 12. The contra account is the raw column 7 account, or
                        // Neu_Skr_VerrechnungsKonto when that is empty, run through the posting
                        // converter.
                        Buchung buchungFW_eur = new Buchung(buchung);

                        buchungFW_eur.AltKonto = "0";
                        buchungFW_eur.KONTO = ersatzKonto;
                        buchungFW_eur.UKONTO_KONTO = "";
                        buchungFW_eur.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungFW_eur.KONTO), buchungFW_eur.AltKonto, faktoren);
                        // Column 12 must hold a number whenever column 11 is filled. An empty
                        // value throws here, and the row goes to the error prompt with the main
                        // posting already stored.
                        buchungFW_eur.BETRAG = Convert.ToDouble(kontoEUR);


                        // An amount of 0 here skips only this posting; the second extra posting
                        // is still built.
                        if (buchungFW_eur.BETRAG != 0)
                        {
                            if (FundstellenProBuchung[7].Replace("\"", "") == String.Empty)
                                buchungFW_eur.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            else
                                buchungFW_eur.GEGENKONTO = Convert.ToString(Convert.ToInt64(FundstellenProBuchung[7].Replace("\"", "")));


                            buchungFW_eur.AltGegenkonto = "0";
                            buchungFW_eur.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungFW_eur.GEGENKONTO, faktoren.KrWechselAktiv);

                            //Unterkontoteilung erforderlich
                            string[] fundstelleKtoGkto_FW = buchungFW_eur.GEGENKONTO.Split('.');
                            if (fundstelleKtoGkto_FW.Length > 1)
                            {
                                unterkonto.UnterkontoBuchungErmitteln(fundstelleKtoGkto_FW[0], fundstelleKtoGkto_FW[1]);
                                buchungFW_eur.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                                buchungFW_eur.GEGENKONTO = unterkonto.KONTO;
                            }

                            buchungFW_eur.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchungFW_eur.GEGENKONTO), buchungFW_eur.AltGegenkonto, faktoren);

                            thirdPartyProvidersImport.ListeBuchung.Add(buchungFW_eur);
                        }
                    }


                    //
                    // KONTO Fremdwährung
                    //
                    if (!String.IsNullOrEmpty(kontoAUD))
                    {
                        // The second extra posting uses the column 13 account and the raw column 9
                        // contra account, or Neu_Skr_VerrechnungsKonto when that is empty,
                        // converted like above.
                        Buchung buchungFW_aud = new Buchung(buchung);

                        buchungFW_aud.AltKonto = "0";
                        buchungFW_aud.KONTO = kontoAUD;
                        buchungFW_aud.UKONTO_KONTO = "";
                        buchungFW_aud.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungFW_aud.KONTO), buchungFW_aud.AltKonto, faktoren);
                        // The column 14 amount is stored with its sign reversed, so 125.5 becomes
                        // -125.5, while the first extra posting keeps the sign of column 12.
                        buchungFW_aud.BETRAG = Convert.ToDouble(kontoAUDEUR) * -1;

                        // continue abandons the rest of the row; nothing follows this block, so
                        // only this posting is not stored.
                        if (buchungFW_aud.BETRAG == 0)
                            continue;

                        if (FundstellenProBuchung[9].Replace("\"", "") == String.Empty)
                            buchungFW_aud.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        else
                            buchungFW_aud.GEGENKONTO = Convert.ToString(Convert.ToInt64(FundstellenProBuchung[9].Replace("\"", "")));


                        buchungFW_aud.AltGegenkonto = "0";
                        buchungFW_aud.GEGENKONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungFW_aud.GEGENKONTO, faktoren.KrWechselAktiv);

                        //Unterkontoteilung erforderlich
                        string[] fundstelleKtoGkto_FW = buchungFW_aud.GEGENKONTO.Split('.');
                        // Here the contra account is split before
                        // NEU_KontoNummernErweiternGegenKonto runs, so that call receives the main
                        // account only. The Unterkonto object is the one used for the main
                        // posting, and this split overwrites its values.
                        if (fundstelleKtoGkto_FW.Length > 1)
                        {
                            unterkonto.UnterkontoBuchungErmitteln(fundstelleKtoGkto_FW[0], fundstelleKtoGkto_FW[1]);
                            buchungFW_aud.UKONTO_GKONTO = unterkonto.UKTO_KONTONR;
                            buchungFW_aud.GEGENKONTO = unterkonto.KONTO;
                        }


                        buchungFW_aud.NEU_KontoNummernErweiternGegenKonto(Convert.ToInt64(buchungFW_aud.GEGENKONTO), buchungFW_aud.AltGegenkonto, faktoren);

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungFW_aud);
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // ErrorResult gets the data-row counter. OK goes on with the next row; any
                    // other answer stops reading the journal but keeps the postings collected so
                    // far.
                    if (buchung.ErrorResult(ex, Datenzeile_Buchung).ToString() == "OK")
                        continue;
                    else
                        break;
                }
            }
            listBuchungen.Clear();
        }

        /// <summary>
        /// Buchungen aus Saldenliste generieren um anschließend aufzubereiten.
        /// </summary>
        /// <param name="path">Pfad zur Saldenliste</param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Buchungen_Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // Builds summary postings from the balance list instead of single journal entries. Per
            // account it creates one opening-balance posting against the matching carry-forward
            // account and up to two year-movement postings against Neu_Skr_VerrechnungsKonto.
            // Columns used are 0 account, 3 and 4 opening debit and credit, 5 and 6 year debit and
            // credit. Accounts that convert to a carry-forward account are left out.
            var listSaldenliste = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Datenzeile_Sachkonto = 0;

            //KTO ACTNAME EB-SOLL EB-Haben JVKZ MVKZ JVKZ-Soll JVKZ-Haben 01-SOLL 01-Haben 02-Soll 02-Haben 03-Soll 03-Haben 04-Soll 04-Haben 05-Soll 05-Haben 06-Soll 06-Haben 07-Soll 07-Haben 08-Soll 08-Haben 09-Soll 09-Haben 10-Soll 10-Haben 11-Soll 11-Haben 12-Soll 12-Haben




            foreach (var FundstellenProBuchung in listSaldenliste.Skip(1))
            {
                Saldo saldo = new Saldo();

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // buchungskreis is never changed, so every posting generated here has
                // BUCHUNGSKREIS 0.
                int buchungskreis = 0;
                string altKonto = string.Empty;
                string konto = string.Empty;
                string uKontoKonto = string.Empty;

                Datenzeile_Sachkonto = Datenzeile_Sachkonto + 1;


                try
                {
                    buchung.AltKonto = FundstellenProBuchung[0].Replace("\"", "");

                    if (buchung.AltKonto == string.Empty)
                        buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    else
                    {
                        double Wert_Konto;
                        if (double.TryParse(buchung.AltKonto, out Wert_Konto))
                            buchung.AltKonto = Wert_Konto.ToString();
                    }

                    //
                    // ANFANG SKIPKONTEN
                    //

                    bool check = false;

                    double Wert_Konto2;

                    if (double.TryParse(buchung.AltKonto, out Wert_Konto2))
                        check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    else
                        check = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);


                    if (check == true)
                        continue;
                    //
                    // ENDE SKIPKONTEN
                    //

                    //Hier wird KONTO als AltKonto übergeben
                    //Kontenrahmenkonvertierung
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt == true)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }


                    // The account data is saved here because each generated posting below replaces
                    // the buchung variable with a new object.
                    altKonto = buchung.AltKonto;
                    konto = buchung.KONTO;
                    uKontoKonto = buchung.UKONTO_KONTO;

                    // Accounts that convert to one of the three carry-forward accounts get no
                    // postings, because their amounts would be posted against themselves.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                        continue;


                    //Eröffnungsbilanz !!!!!
                    saldo.EbSoll = Convert.ToDouble(FundstellenProBuchung[3].Replace("\"", ""));
                    saldo.EbHaben = Convert.ToDouble(FundstellenProBuchung[4].Replace("\"", ""));
                    // The opening balance is debit minus credit rounded to cents, so 1500 and 200
                    // give 1300. A negative result is posted as a negative amount, and 0 creates
                    // no posting.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);


                    if (saldo.EbSaldo != 0)
                    {
                        // Every generated line gets its own Buchung and Unterkonto objects, so the
                        // postings already stored are not changed by later lines.
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "7";
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = uKontoKonto;

                        // The carry-forward contra account depends on the old number. If the old
                        // number times Multiplikator_Sachkonten is up to Neu_Skr_Bis_Sachkonten,
                        // it is Neu_Skr_Sv_Sach. If the old number times
                        // Multiplikator_Personenkonten is within the debtor range, it is
                        // Neu_Skr_Sv_Deb; anything else gets Neu_Skr_Sv_Kred. For example, 1200
                        // with multiplier 1 and limit 9999 gets Neu_Skr_Sv_Sach.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren
                             && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        else
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.WjMonat = 1;
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // The opening posting is placed in fiscal month 1, and its document number
                        // is the new account plus _1, for example 1200_1.
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    //Buchungszahlen soll dezimal formatieren
                    //Buchungszahlen zu split in Soll und Haben
                    saldo.JvkzSoll = Convert.ToDouble(FundstellenProBuchung[5].Replace("\"", ""));

                    // A year debit total other than 0 becomes one posting with BUCHUNGSSL 4
                    // against Neu_Skr_VerrechnungsKonto. It is dated in the fiscal month that
                    // Saldo_LetzterMonat_WjMonat returns for this new posting.
                    if (saldo.JvkzSoll != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = uKontoKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BETRAG = saldo.JvkzSoll;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                    saldo.JvkZHaben = Convert.ToDouble(FundstellenProBuchung[6].Replace("\"", ""));

                    if (saldo.JvkZHaben != 0)
                    {
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchung.BUCHUNGSKREIS = buchungskreis;
                        buchung.BUCHUNGSSL = "4";
                        buchung.AltKonto = altKonto;
                        buchung.KONTO = konto;
                        buchung.UKONTO_KONTO = uKontoKonto;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // The credit total is posted with its sign reversed, so 800 becomes -800.
                        // One account can therefore yield up to three postings.
                        buchung.BETRAG = saldo.JvkZHaben * -1;

                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }


                }
                catch (Exception ex)
                {
                    // The error is reported with the latest posting object, which may already be
                    // stored in the list. OK continues with the next account; any other answer
                    // stops the loop.
                    if (buchung.ErrorResult(ex, Datenzeile_Sachkonto).ToString() == "OK")
                        continue;
                    else
                        break;
                }
            }

            listSaldenliste.Clear();
        }

        /// <summary>
        /// Importiert die Saldenliste (EB-Werte, Jahresverkehrszahlen, Endsaldo)
        /// und teilt die Salden nach Sachkonten, Debitoren und Kreditoren auf.
        /// </summary>
        /// <param name="path">Die Saldenliste als Pfad</param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Creates one Saldo per balance-list row with opening balance, year movement and
            // closing balance. Each Saldo is dated at the fiscal-year end with
            // Neu_Skr_VerrechnungsKonto as contra account and is filed under general ledger,
            // debtors or creditors by its converted number. Columns used: 0 account, 3 and 4
            // opening debit and credit, 5 and 6 year debit and credit, 9 and 10 closing debit and
            // credit. After all rows the three lists are sorted by account.
            var listSaldenListe = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
            int Datenzeile_Saldenliste = 0;

            // KTO  ACTNAME   EB-SOLL EB-Haben JVKZ  MVKZ JVKZ-Soll JVKZ-Haben 01-SOLL 01-Haben 02-Soll 02-Haben 03-Soll 03-Haben 04-Soll 04-Haben 05-Soll 05-Haben 06-Soll 06-Haben 07-Soll 07-Haben 08-Soll 08-Haben 09-Soll 09-Haben 10-Soll 10-Haben 11-Soll 11-Haben 12-Soll 12-Haben


            foreach (var FundstellenProBuchung in listSaldenListe.Skip(1))
            {
                Saldo saldo = new Saldo();


                try
                {
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.AltKonto = FundstellenProBuchung[0].Replace("\"", "");
                    // The old account must be numeric here; otherwise Convert.ToInt64 throws and
                    // the row goes to ErrorResult. Only the part of the converted number before a
                    // dot is kept.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    string[] splitPunkt = saldo.KONTO.Split('.');
                    if (splitPunkt.Length > 1)
                        saldo.KONTO = splitPunkt[0];
                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);


                    //Eröffnungsbilanz !!!!!
                    saldo.EbSoll = Convert.ToDouble(FundstellenProBuchung[3].Replace("\"", ""));
                    saldo.EbHaben = Convert.ToDouble(FundstellenProBuchung[4].Replace("\"", ""));
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);


                    saldo.JvkzSoll = Convert.ToDouble(FundstellenProBuchung[5].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(FundstellenProBuchung[6].Replace("\"", ""));

                    // The year movement is debit minus credit rounded to cents, so 4000 and 2500.5
                    // give 1499.5. SaldoLetzterMonat receives the same two totals.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);

                    saldo.SaldoJahrSoll = Convert.ToDouble(FundstellenProBuchung[9].Replace("\"", ""));
                    saldo.SaldoJahrHaben = Convert.ToDouble(FundstellenProBuchung[10].Replace("\"", ""));
                    // The closing balance is column 9 minus column 10 rounded to cents, so 5000
                    // and 3200 give 1800. The label lookup below uses Dict_Beschriftungen from
                    // Konten and leaves accounts that are missing from the chart without a label.
                    saldo.EndSaldo = Math.Round(saldo.SaldoJahrSoll - saldo.SaldoJahrHaben, 2);

                    //
                    // Aufbereitung Saldo
                    //



                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                        saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.KONTO];
                    else
                        saldo.BEZEICHNUNG = string.Empty;

                    // Unlike Konten, this split uses the converted number without a multiplier.
                    // Below Neu_Skr_Von_Debitoren it is a general-ledger balance; above
                    // Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren it is a debtor;
                    // anything else is a creditor.
                    if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer leaves the method before the sorting, so
                    // the lists stay in input order.
                    if (saldo.ErrorResult(ex, Datenzeile_Saldenliste).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            listSaldenListe.Clear();

            // Sorting throws if any stored KONTO is not numeric, and it also reorders entries
            // added by earlier calls.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }



        #region Anlagenbuchhaltung
        /// <summary>
        /// Builds, per inventory row, the asset master record, its yearly development and a Vortrag
        /// movement dated at the fiscal-year start. The inventory row supplies column 0 number
        /// (such as 2501-01), 1 label, 2 acquisition date, 3 depreciation code, 4 useful life in
        /// years, 6 AKHKEndeWj, 7 NAfaVj and 8 the year's depreciation. Year-start cost, additions,
        /// disposals and book values come from the matching mirror row. Rows 1 to Count-2 are read,
        /// so the header and the last line are never used.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int ZeileImportlinie = 0;
            StringReader strReader;

            for (int ZeileInventarstammOriginal = 1; ZeileInventarstammOriginal < listeOriginalAnlagenInventarStamm.Count - 1; ZeileInventarstammOriginal++)
            {
                string[] zeilenLesen;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();
                try
                {
                    /*
                     * 2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	0	20.470,00	3.885,30	24.355,30	1.463,53	7.126,11	13.765,66	-3.040,00	-577,60	0,00	0,00	
                     * 
                     * 
                     * 0         1               2           3   4   5   6   7   8   9   10  11  12  13    
                      "2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	20.470	24.355,3	1463,53	22.414,59, 7,30",20.04.2015
                    */
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    // Each line is parsed on its own with TextFieldParser honouring quoted fields.
                    // When that throws, for example on a quote inside an unquoted field, the catch
                    // parses the same line again with quote handling off.
                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = true;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }
                catch (Exception ex)
                {
                    //Alternativdurchgang ohne "";true
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = false;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }


                try
                {
                    ZeileImportlinie = ZeileInventarstammOriginal;

                    wirtschaftsgut.Buchungskreis = 0;


                    // Column 0 is split at the hyphen. 2501-01 gives the old account 2501, which
                    // is converted to the new general-ledger number. A number without a hyphen
                    // makes zeile01[1] throw, and the row goes to the error prompt.
                    string[] zeile01 = zeilenLesen[0].Replace("\"", "").Split('-');
                    long konto01 = Convert.ToInt64(zeile01[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto =
                        Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto01), faktoren.KrWechselAktiv));

                    string[] FundstellenAuftrennen = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (FundstellenAuftrennen.Length > 1)
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(FundstellenAuftrennen[0]);

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    // The id is the account number followed by the suffix text: 2501 and 01 give
                    // 250101. It also serves as the inventory number.
                    wirtschaftsgut.WgId = konto01 + (zeile01[1].Replace("\"", string.Empty));
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;

                    // Semicolons in the label are replaced by spaces.
                    wirtschaftsgut.InventarBezeichnung = zeilenLesen[1].Replace("\"", "").Replace(";", " ");


                    // Column 3 holds the source depreciation code, mapped below: deg and d/l to 2,
                    // geb to 12, gwg and hsv to 4, k and an empty code to 80, kts, lin and sb to
                    // 1, sas and spo to 7. Matching is case-sensitive, and any other code stays as
                    // read, without a text.
                    wirtschaftsgut.Afa_Art = zeilenLesen[3].Replace("\"", "");


                    //Je nach Fibusoftware sind Werte unterschiedlich
                    //Hier Lexware
                    //Die Einträge werden untereinander geprüft.
                    //2 = Degressive Afa
                    //1 = Linear
                    //4 = GWG
                    //80 = ohne Afa


                    //
                    //4 = GWG (+Direktabschreibung)
                    //7 = Sammelposten(Weitere Informationen im Voyager-Help-Center)
                    //80 = Abschreibung ohne Afa
                    //1 = Linear / Literal
                    //12 = Lineare Afa 2 %
                    //2 = Degressive Afa


                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("deg"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("d/l"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("geb"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("gwg"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("hsv"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("k"))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "Keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("kts"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("lin"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sas"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sb"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("spo"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }

                    // The acquisition date text is also used unchanged as the depreciation start
                    // date.
                    wirtschaftsgut.AKHKDatum = zeilenLesen[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;

                    // The useful life is read in years and stored in months, so 7 gives 84.
                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(zeilenLesen[4].Replace("\"", "")) * 12;
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(zeilenLesen[6].Replace("\"", ""));

                    wirtschaftsgut.NAfaVj = Convert.ToDouble(zeilenLesen[7].Replace("\"", ""));


                    double afaZugang = Convert.ToDouble(zeilenLesen[8].Replace("\"", ""));

                    // The full inventory number with hyphen and without quotes is the key for the
                    // mirror lookup below.
                    string InventarnummerA = zeilenLesen[0].Replace("\"", "");

                    // Finds the mirror row whose column 0 equals the full inventory number; the
                    // first match is used, and rows 0 to Count-2 are searched. A mirror row that
                    // cannot be read shows its error with the text before the first semicolon, and
                    // the search goes on. Without a match, none of the mirror values below are
                    // assigned.
                    for (int zeileAnlagenSpiegel = 0; zeileAnlagenSpiegel < listeOriginalAnlagenSpiegel.Count - 1; zeileAnlagenSpiegel++)
                    {
                        try
                        {
                            if (InventarnummerA == listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // Mirror columns used here: 5 AKHKBeginnWj, 6 Akhk_Zugang, 8
                                // Akhk_Abgang, 10 Akhk_Zuschreibung, 9 the transfer value, 12
                                // StWertWjBeg, 14 StWertWjEnd and 13 NAfaWjEnd.
                                wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(5).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(6).Replace("\"", ""));
                                inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(8).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(10).Replace("\"", ""));

                                inventarentwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(9).Replace("\"", ""));
                                // A negative transfer value is moved to Akhk_UmbuchungMinus as a
                                // positive amount, so -3040 gives Plus 0 and Minus 3040.
                                if (inventarentwicklung.Akhk_UmbuchungPlus < 0)
                                {
                                    inventarentwicklung.Akhk_UmbuchungMinus = inventarentwicklung.Akhk_UmbuchungPlus * -1;
                                    inventarentwicklung.Akhk_UmbuchungPlus = 0;
                                }

                                inventarentwicklung.Buchwert_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(9).Replace("\"", ""));
                                if (inventarentwicklung.Buchwert_UmbuchungPlus < 0)
                                {
                                    inventarentwicklung.Buchwert_UmbuchungMinus = inventarentwicklung.Buchwert_UmbuchungPlus * -1;
                                    inventarentwicklung.Buchwert_UmbuchungPlus = 0;
                                }



                                wirtschaftsgut.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(12).Replace("\"", ""));
                                wirtschaftsgut.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(14).Replace("\"", ""));

                                wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }



                    // An asset with AKHKBeginnWj 0 gets NAfaVj 0, even when column 7 held a value.
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                        wirtschaftsgut.NAfaVj = 0;

                    // These five settings get the same fixed values for every asset; the inventory
                    // row does not influence them.
                    wirtschaftsgut.Restwert = 1;
                    wirtschaftsgut.UebDegLin = "1";
                    wirtschaftsgut.WirkGlAfaBetrag = "1";

                    wirtschaftsgut.Rundung = "1";
                    wirtschaftsgut.UstObjekt = "1";


                    // The development record repeats the asset's identity, account, useful life
                    // and cost values, so each development entry stands on its own next to the
                    // master record.
                    inventarentwicklung.Buchungskreis = 0;
                    inventarentwicklung.Inventarnummer = wirtschaftsgut.Inventarnummer;
                    inventarentwicklung.Bezeichnung = wirtschaftsgut.InventarBezeichnung;
                    inventarentwicklung.FibuKonto = wirtschaftsgut.FibuKonto;
                    inventarentwicklung.GesNd = wirtschaftsgut.NutzungsdauerMonate;
                    inventarentwicklung.Akhk_Datum = wirtschaftsgut.AKHKDatum;
                    inventarentwicklung.Akhk_BeginnWj = wirtschaftsgut.AKHKBeginnWj;
                    inventarentwicklung.Akhk_EndeWj = wirtschaftsgut.AKHKEndeWj;

                    // The book-value movements copy the cost movements. The year's depreciation
                    // from column 8 is used both as Afa_Zugang and as Buchwert_Afa.
                    inventarentwicklung.Buchwert_Zugang = inventarentwicklung.Akhk_Zugang;
                    inventarentwicklung.Buchwert_Abgang = inventarentwicklung.Akhk_Abgang;
                    inventarentwicklung.Buchwert_Zuschreibung = inventarentwicklung.Akhk_Zuschreibung;


                    inventarentwicklung.Afa_Zugang = afaZugang;
                    inventarentwicklung.Buchwert_Afa = afaZugang;

                    inventarentwicklung.Buchwert_EndeWj = wirtschaftsgut.StWertWjEnd;
                    inventarentwicklung.Buchwert_BeginnWj = wirtschaftsgut.StWertWjBeg;
                    inventarentwicklung.Afa_BeginnDatum = wirtschaftsgut.Afa_BeginnDatum;
                    inventarentwicklung.Afa_BeginnWj = wirtschaftsgut.NAfaVj;
                    inventarentwicklung.Afa_EndeWj = wirtschaftsgut.NAfaWjEnd;

                    if (inventarentwicklung.Akhk_Zugang > 0)
                        inventarentwicklung.Afa_Zugang = afaZugang;

                    inventarentwicklung.Afa_Art = wirtschaftsgut.Afa_Art;
                    inventarentwicklung.UstObjekt = "1";

                    // With a disposal, the book value leaving is the year-start book value minus
                    // this year's depreciation, so 5000 and 1200 give 3800. The depreciation
                    // leaving is prior plus current depreciation, so 6000 and 1200 give 7200.
                    if (inventarentwicklung.Akhk_Abgang != 0)
                    {
                        inventarentwicklung.Buchwert_Abgang = inventarentwicklung.Buchwert_BeginnWj - afaZugang;
                        inventarentwicklung.Afa_Abgang = Math.Round(inventarentwicklung.Afa_BeginnWj + inventarentwicklung.Afa_Zugang, 2);
                    }


                    // The master record and development are stored for every row that gets this
                    // far; the Vortrag movement is stored only when its cost amount is not 0.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wirtschaftsgut);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung);


                    //
                    //Erstellung der INventarbewegung
                    //

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.WgId;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
                    inventarbewegung.BewegArtNr = "100";
                    inventarbewegung.BewegArtText = "\"Vortrag\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    inventarbewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();
                    inventarbewegung.AhkBetrag = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarbewegung.NAfa = wirtschaftsgut.NAfaVj;
                    // The Vortrag movement carries the year-start book value, year-start cost and
                    // prior depreciation at Wj_Beginn, and an asset without year-start cost gets
                    // none.
                    if (Convert.ToDouble(inventarbewegung.AhkBetrag) != 0)
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                }
                catch (Exception ex)
                {
                    // OK skips to the next inventory row, and Cancel ends this step only;
                    // DatenEinlesen still runs the following asset steps.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine
                                            + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine
                                            + "in Zeile: " + ZeileImportlinie.ToString() + Environment.NewLine + Environment.NewLine
                                            + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine
                                            + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine
                                            + "Meldung: " + Environment.NewLine + ex.Message
                                           , "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Creates one Normal-Afa movement per inventory row, dated at the fiscal-year end. NAfa is
        /// the year's depreciation from inventory column 8, Bmgl is AKHKBeginnWj from the mirror,
        /// and BmglRestNd is the full useful life in months. Parsing and mirror lookup work as in
        /// AnlagenbuchhaltungStamm, and the movement is stored even when the depreciation is 0.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int ZeileImportlinie = 0;
            StringReader strReader;

            for (int ZeileInventarstammOriginal = 1; ZeileInventarstammOriginal < listeOriginalAnlagenInventarStamm.Count - 1; ZeileInventarstammOriginal++)
            {
                string[] zeilenLesen;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();

                try
                {
                    /*
                     * 2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	0	20.470,00	3.885,30	24.355,30	1.463,53	7.126,11	13.765,66	-3.040,00	-577,60	0,00	0,00	
                     * 
                     * 
                     * 0         1               2           3   4   5   6   7   8   9   10  11  12  13    
                      "2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	20.470	24.355,3	1463,53	22.414,59, 7,30",20.04.2015
                    */
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    // This is the same two-pass parse as in AnlagenbuchhaltungStamm: quoted fields
                    // first, then unquoted if that throws.
                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = true;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }
                catch (Exception ex)
                {
                    //Alternativdurchgang ohne "";true
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = false;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }


                try
                {
                    ZeileImportlinie = ZeileInventarstammOriginal;

                    wirtschaftsgut.Buchungskreis = 0;


                    // The account conversion and the id building, such as 2501-01 to 250101, match
                    // AnlagenbuchhaltungStamm, so the movement refers to the same asset id.
                    string[] zeile01 = zeilenLesen[0].Replace("\"", "").Split('-');
                    long konto01 = Convert.ToInt64(zeile01[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto =
                        Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto01), faktoren.KrWechselAktiv));

                    string[] FundstellenAuftrennen = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (FundstellenAuftrennen.Length > 1)
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(FundstellenAuftrennen[0]);


                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.WgId = konto01 + (zeile01[1].Replace("\"", string.Empty));
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;

                    wirtschaftsgut.InventarBezeichnung = zeilenLesen[1].Replace("\"", "").Replace(";", " ");

                    // The depreciation code is mapped with the same table as in
                    // AnlagenbuchhaltungStamm.
                    wirtschaftsgut.Afa_Art = zeilenLesen[3].Replace("\"", "");


                    //Je nach Fibusoftware sind Werte unterschiedlich
                    //Hier Lexware
                    //Die Einträge werden untereinander geprüft.
                    //2 = Degressive Afa
                    //1 = Linear
                    //4 = GWG
                    //80 = ohne Afa


                    //
                    //4 = GWG (+Direktabschreibung)
                    //7 = Sammelposten(Weitere Informationen im Voyager-Help-Center)
                    //80 = Abschreibung ohne Afa
                    //1 = Linear / Literal
                    //12 = Lineare Afa 2 %
                    //2 = Degressive Afa


                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("deg"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("d/l"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("geb"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("gwg"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("hsv"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("k"))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "Keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("kts"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("lin"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sas"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sb"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("spo"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }

                    wirtschaftsgut.AKHKDatum = zeilenLesen[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;

                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(zeilenLesen[4].Replace("\"", "")) * 12;
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(zeilenLesen[6].Replace("\"", ""));


                    // The year's depreciation from column 8 becomes the NAfa of the movement.
                    double afaZugang = Convert.ToDouble(zeilenLesen[8].Replace("\"", ""));

                    string InventarnummerA = zeilenLesen[0].Replace("\"", "");



                    // The mirror lookup works as in AnlagenbuchhaltungStamm; its first match
                    // supplies AKHKBeginnWj for Bmgl.
                    for (int zeileAnlagenSpiegel = 0; zeileAnlagenSpiegel < listeOriginalAnlagenSpiegel.Count - 1; zeileAnlagenSpiegel++)
                    {
                        try
                        {
                            if (InventarnummerA == listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(5).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(6).Replace("\"", ""));

                                inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(8).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(10).Replace("\"", ""));



                                wirtschaftsgut.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(12).Replace("\"", ""));
                                wirtschaftsgut.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(14).Replace("\"", ""));

                                wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }


                    // NAfaVj comes straight from column 7 here, without the zero-cost rule of
                    // AnlagenbuchhaltungStamm.
                    wirtschaftsgut.NAfaVj = Convert.ToDouble(zeilenLesen[7].Replace("\"", ""));
                    inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(zeilenLesen[7].Replace("\"", ""));

                    inventarentwicklung.Afa_Zugang = afaZugang;

                    inventarbewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    inventarbewegung.Bmgl = wirtschaftsgut.AKHKBeginnWj.ToString();
                    inventarbewegung.BmglRestNd = wirtschaftsgut.NutzungsdauerMonate.ToString();

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.WgId;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarbewegung.BewegArtNr = "7000";
                    inventarbewegung.BewegArtText = "\"Normal-Afa\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";
                    inventarbewegung.StWert = string.Empty;
                    inventarbewegung.AhkBetrag = string.Empty;
                    inventarbewegung.NAfa = afaZugang;

                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);

                }
                catch (Exception ex)
                {
                    // OK skips the row, and Cancel ends only this step.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine
                                            + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine
                                            + "in Zeile: " + ZeileImportlinie.ToString() + Environment.NewLine + Environment.NewLine
                                            + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine
                                            + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine
                                            + "Meldung: " + Environment.NewLine + ex.Message
                                           , "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Creates an external Zugang plus movement for every asset whose mirror row shows an
        /// addition. It is dated at the acquisition date, has the addition amount as cost and no
        /// depreciation, and raises faktoren.Anzahl_Inventar_Zugang by one. Parsing, id building
        /// and mirror lookup match AnlagenbuchhaltungStamm.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int ZeileImportlinie = 0;
            StringReader strReader;

            for (int ZeileInventarstammOriginal = 1; ZeileInventarstammOriginal < listeOriginalAnlagenInventarStamm.Count - 1; ZeileInventarstammOriginal++)
            {
                string[] zeilenLesen;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();
                try
                {
                    /*
                     * 2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	0	20.470,00	3.885,30	24.355,30	1.463,53	7.126,11	13.765,66	-3.040,00	-577,60	0,00	0,00	
                     * 
                     * 
                     * 0         1               2           3   4   5   6   7   8   9   10  11  12  13    
                      "2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	20.470	24.355,3	1463,53	22.414,59, 7,30",20.04.2015
                    */
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    // This is the same two-pass parse as in the other asset steps: quoted fields
                    // first, then unquoted.
                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = true;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }
                catch (Exception ex)
                {
                    //Alternativdurchgang ohne "";true
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = false;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }


                try
                {
                    ZeileImportlinie = ZeileInventarstammOriginal;

                    wirtschaftsgut.Buchungskreis = 0;


                    string[] zeile01 = zeilenLesen[0].Replace("\"", "").Split('-');
                    long konto01 = Convert.ToInt64(zeile01[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto =
                        Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto01), faktoren.KrWechselAktiv));

                    string[] FundstellenAuftrennen = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (FundstellenAuftrennen.Length > 1)
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(FundstellenAuftrennen[0]);

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.WgId = konto01 + (zeile01[1].Replace("\"", string.Empty));
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;

                    wirtschaftsgut.InventarBezeichnung = zeilenLesen[1].Replace("\"", "").Replace(";", " ");

                    wirtschaftsgut.Afa_Art = zeilenLesen[3].Replace("\"", "");


                    //Je nach Fibusoftware sind Werte unterschiedlich
                    //Hier Lexware
                    //Die Einträge werden untereinander geprüft.
                    //2 = Degressive Afa
                    //1 = Linear
                    //4 = GWG
                    //80 = ohne Afa


                    //
                    //4 = GWG (+Direktabschreibung)
                    //7 = Sammelposten(Weitere Informationen im Voyager-Help-Center)
                    //80 = Abschreibung ohne Afa
                    //1 = Linear / Literal
                    //12 = Lineare Afa 2 %
                    //2 = Degressive Afa


                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("deg"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("d/l"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("geb"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("gwg"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("hsv"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("k"))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "Keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("kts"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("lin"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sas"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sb"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("spo"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }

                    wirtschaftsgut.AKHKDatum = zeilenLesen[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;

                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(zeilenLesen[4].Replace("\"", "")) * 12;
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(zeilenLesen[6].Replace("\"", ""));



                    double afaZugang = Convert.ToDouble(zeilenLesen[8].Replace("\"", ""));

                    string InventarnummerA = zeilenLesen[0].Replace("\"", "");

                    // Only mirror columns 5, 6, 14 and 13 are read in this step; the first
                    // matching row wins.
                    for (int zeileAnlagenSpiegel = 0; zeileAnlagenSpiegel < listeOriginalAnlagenSpiegel.Count - 1; zeileAnlagenSpiegel++)
                    {
                        try
                        {
                            if (InventarnummerA == listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(5).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(6).Replace("\"", ""));
                                wirtschaftsgut.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(14).Replace("\"", ""));

                                wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(13).Replace("\"", ""));

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }

                    // Assets with an addition of 0 produce no movement in this step.
                    if (inventarentwicklung.Akhk_Zugang == 0)
                        continue;



                    inventarentwicklung.Afa_Zugang = afaZugang;

                    wirtschaftsgut.NAfaVj = 0;


                    // The movement carries the new asset account and the asset label as posting
                    // text.
                    inventarbewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarbewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.WgId;
                    inventarbewegung.BewegKey = "1";
                    // The movement date is the acquisition-date text from inventory column 2,
                    // taken unchanged, and the movement is marked external (e).
                    inventarbewegung.BewegDatum = wirtschaftsgut.AKHKDatum;
                    inventarbewegung.BewegArtNr = "1300";
                    inventarbewegung.BewegArtText = "\"Zugang plus\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "e";
                    inventarbewegung.StWert = "0";
                    inventarbewegung.AhkBetrag = inventarentwicklung.Akhk_Zugang.ToString();
                    inventarbewegung.NAfa = 0;

                    if (inventarentwicklung.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                        // Each stored addition raises the counter by one.
                        faktoren.Anzahl_Inventar_Zugang += 1;
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row, and Cancel ends only this step.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine
                                            + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine
                                            + "in Zeile: " + ZeileImportlinie.ToString() + Environment.NewLine + Environment.NewLine
                                            + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine
                                            + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine
                                            + "Meldung: " + Environment.NewLine + ex.Message
                                           , "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Creates an external Vollabgang movement for every asset whose mirror row shows a
        /// disposal. Date and proceeds come from the row with the same inventory number in the
        /// disposal list, column 5 for the date and column 4 for the proceeds. Depreciation and
        /// book value are recomputed from the mirror's year-start values and the year's
        /// depreciation. Each stored movement raises faktoren.Anzahl_Inventar_Abgang by one.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, List<string> listeOriginalAnlagenAbgang, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int ZeileImportlinie = 0;
            StringReader strReader;

            for (int ZeileInventarstammOriginal = 1; ZeileInventarstammOriginal < listeOriginalAnlagenInventarStamm.Count - 1; ZeileInventarstammOriginal++)
            {
                string[] zeilenLesen;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();
                try
                {
                    /*
                     * 2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	0	20.470,00	3.885,30	24.355,30	1.463,53	7.126,11	13.765,66	-3.040,00	-577,60	0,00	0,00	
                     * 
                     * 
                     * 0         1               2           3   4   5   6   7   8   9   10  11  12  13    
                      "2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	20.470	24.355,3	1463,53	22.414,59, 7,30",20.04.2015
                    */
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    // This is the same two-pass parse as in the other asset steps.
                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = true;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }
                catch (Exception ex)
                {
                    //Alternativdurchgang ohne "";true
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = false;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }


                try
                {
                    ZeileImportlinie = ZeileInventarstammOriginal;

                    wirtschaftsgut.Buchungskreis = 0;


                    string[] zeile01 = zeilenLesen[0].Replace("\"", "").Split('-');
                    long konto01 = Convert.ToInt64(zeile01[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto =
                        Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto01), faktoren.KrWechselAktiv));

                    string[] FundstellenAuftrennen = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (FundstellenAuftrennen.Length > 1)
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(FundstellenAuftrennen[0]);


                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.WgId = konto01 + (zeile01[1].Replace("\"", string.Empty));
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;

                    wirtschaftsgut.InventarBezeichnung = zeilenLesen[1].Replace("\"", "").Replace(";", " ");

                    wirtschaftsgut.Afa_Art = zeilenLesen[3].Replace("\"", "");


                    //Je nach Fibusoftware sind Werte unterschiedlich
                    //Hier Lexware
                    //Die Einträge werden untereinander geprüft.
                    //2 = Degressive Afa
                    //1 = Linear
                    //4 = GWG
                    //80 = ohne Afa


                    //
                    //4 = GWG (+Direktabschreibung)
                    //7 = Sammelposten(Weitere Informationen im Voyager-Help-Center)
                    //80 = Abschreibung ohne Afa
                    //1 = Linear / Literal
                    //12 = Lineare Afa 2 %
                    //2 = Degressive Afa


                    if (string.IsNullOrEmpty(wirtschaftsgut.Afa_Art))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("deg"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("d/l"))
                    {
                        wirtschaftsgut.Afa_Art = "2";
                        wirtschaftsgut.Afa_ArtText = "Degr. m. auto. Ueb.";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("geb"))
                    {
                        wirtschaftsgut.Afa_Art = "12";
                        wirtschaftsgut.Afa_ArtText = "Lin. Geb. Afa 2 %";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("gwg"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("hsv"))
                    {
                        wirtschaftsgut.Afa_Art = "4";
                        wirtschaftsgut.Afa_ArtText = "GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("k"))
                    {
                        wirtschaftsgut.Afa_Art = "80";
                        wirtschaftsgut.Afa_ArtText = "Keine Afa";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("kts"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("lin"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sas"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("sb"))
                    {
                        wirtschaftsgut.Afa_Art = "1";
                        wirtschaftsgut.Afa_ArtText = "Linear";
                    }
                    else if (wirtschaftsgut.Afa_Art.Equals("spo"))
                    {
                        wirtschaftsgut.Afa_Art = "7";
                        wirtschaftsgut.Afa_ArtText = "Pool-GWG";
                    }

                    wirtschaftsgut.AKHKDatum = zeilenLesen[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;

                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(zeilenLesen[4].Replace("\"", "")) * 12;
                    // For a disposed asset, the year-end cost is 0 instead of being read from
                    // column 6.
                    wirtschaftsgut.AKHKEndeWj = 0;



                    double afaZugang = Convert.ToDouble(zeilenLesen[8].Replace("\"", ""));

                    string InventarnummerA = zeilenLesen[0].Replace("\"", "");

                    for (int zeileAnlagenSpiegel = 0; zeileAnlagenSpiegel < listeOriginalAnlagenSpiegel.Count - 1; zeileAnlagenSpiegel++)
                    {
                        try
                        {
                            if (InventarnummerA == listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(5).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(6).Replace("\"", ""));

                                inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(8).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(10).Replace("\"", ""));


                                wirtschaftsgut.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(12).Replace("\"", ""));
                                // The year-end book value is likewise 0 instead of being read from
                                // column 14.
                                wirtschaftsgut.StWertWjEnd = 0;

                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }


                    // Only assets with a disposal amount other than 0 go on. The disposal list is
                    // searched from row 1 to Count-2 and the first matching row wins. Read errors
                    // there are ignored, and without a match BewegDatum and Erloes stay
                    // unassigned.
                    if (inventarentwicklung.Akhk_Abgang == 0)
                        continue;


                    //
                    //Ermittlung des Datums/Betrages von Abgang
                    //
                    for (int zeileAnlagenAbgang = 1; zeileAnlagenAbgang < listeOriginalAnlagenAbgang.Count - 1; zeileAnlagenAbgang++)
                    {
                        try
                        {
                            if (InventarnummerA == listeOriginalAnlagenAbgang[zeileAnlagenAbgang].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                // Column 5 of the disposal row is taken as the movement date text
                                // and column 4 as the proceeds, both unchanged apart from removed
                                // quotes.
                                inventarbewegung.BewegDatum = listeOriginalAnlagenAbgang[zeileAnlagenAbgang].Split('\t').ElementAt(5).Replace("\"", "");
                                inventarbewegung.Erloes = listeOriginalAnlagenAbgang[zeileAnlagenAbgang].Split('\t').ElementAt(4).Replace("\"", "");
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                    }


                    inventarentwicklung.Afa_Zugang = afaZugang;
                    inventarentwicklung.Buchwert_Zugang = afaZugang;
                    inventarentwicklung.Buchwert_Afa = 0;
                    // The book value leaving is the year-start book value minus this year's
                    // depreciation, the same rule as in AnlagenbuchhaltungStamm.
                    inventarentwicklung.Buchwert_Abgang = wirtschaftsgut.StWertWjBeg - afaZugang;

                    // Depreciation at disposal is year-start cost minus year-start book value plus
                    // this year's depreciation. Cost 10000, book value 4000 and depreciation 1000
                    // give NAfa 7000 and NAfaVj 6000.
                    wirtschaftsgut.NAfaWjEnd = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + afaZugang;
                    inventarbewegung.NAfa = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg + afaZugang;
                    inventarentwicklung.Afa_Abgang = wirtschaftsgut.NAfaWjEnd;

                    wirtschaftsgut.NAfaVj = wirtschaftsgut.AKHKBeginnWj - wirtschaftsgut.StWertWjBeg;


                    inventarbewegung.KontoNrNeu = wirtschaftsgut.FibuKonto;
                    inventarbewegung.BuchTxt = wirtschaftsgut.InventarBezeichnung;

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.WgId;
                    inventarbewegung.BewegKey = "1";
                    inventarbewegung.BewegDatum = inventarbewegung.BewegDatum;
                    inventarbewegung.BewegArtNr = "4100";
                    inventarbewegung.BewegArtText = "\"Vollabgang\"";
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "e";
                    // The remaining StWert is the year-start book value minus this year's
                    // depreciation, 3000 in the example above, and AhkBetrag is the disposal
                    // amount from mirror column 8.
                    inventarbewegung.StWert = Convert.ToString(wirtschaftsgut.StWertWjBeg - afaZugang);
                    inventarbewegung.AhkBetrag = inventarentwicklung.Akhk_Abgang.ToString();

                    if (inventarentwicklung.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                        faktoren.Anzahl_Inventar_Abgang += 1;
                    }

                }
                catch (Exception ex)
                {
                    // OK skips the row, and Cancel ends only this step.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine
                                            + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine
                                            + "in Zeile: " + ZeileImportlinie.ToString() + Environment.NewLine + Environment.NewLine
                                            + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine
                                            + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine
                                            + "Meldung: " + Environment.NewLine + ex.Message
                                           , "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Creates a closing Summe movement per inventory row, dated at the fiscal-year end and
        /// marked internal. AhkBetrag is the year-end acquisition cost from inventory column 6,
        /// NAfa is NAfaWjEnd from column 13, and SAfa is 0. Every parsed row yields this movement,
        /// and unlike the other asset steps no depreciation code is read.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenSpiegel, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int ZeileImportlinie = 0;
            StringReader strReader;

            for (int ZeileInventarstammOriginal = 1; ZeileInventarstammOriginal < listeOriginalAnlagenInventarStamm.Count - 1; ZeileInventarstammOriginal++)
            {
                string[] zeilenLesen;
                Wirtschaftsgut wirtschaftsgut = new Wirtschaftsgut();
                Inventarentwicklung inventarentwicklung = new Inventarentwicklung();
                InventarBewegung inventarbewegung = new InventarBewegung();
                try
                {
                    /*
                     * 2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	0	20.470.00	3.885.30	24.355.30	1.463.53	7.126.11	13.765.66	-3.040.00	-577.60	0.00	0.00	
                     * 
                     * 
                     * 0         1               2           3   4   5   6   7   8   9   10  11  12  13    
                      "2501-01	AURIGA DT 6300	24.11.2012	k	7	7	3	20.470	24.355.3	1463.53	22.414.59, 7.30",20.04.2015
                    */
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    // This is the same two-pass parse as in the other asset steps.
                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = true;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }
                catch (Exception ex)
                {
                    //Alternativdurchgang ohne "";true
                    strReader = new StringReader(listeOriginalAnlagenInventarStamm[ZeileInventarstammOriginal]);

                    Microsoft.VisualBasic.FileIO.TextFieldParser obj_TextFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(strReader);
                    {
                        obj_TextFieldParser.Delimiters = new string[] { "\t" };
                        obj_TextFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        obj_TextFieldParser.HasFieldsEnclosedInQuotes = false;

                        zeilenLesen = obj_TextFieldParser.ReadFields();
                        obj_TextFieldParser.Dispose();

                        strReader.Dispose();
                        strReader = null;
                    }
                }


                try
                {
                    ZeileImportlinie = ZeileInventarstammOriginal;

                    wirtschaftsgut.Buchungskreis = 0;


                    string[] zeile01 = zeilenLesen[0].Replace("\"", "").Split('-');
                    long konto01 = Convert.ToInt64(zeile01[0].Replace("\"", ""));
                    wirtschaftsgut.FibuKonto =
                        Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(konto01), faktoren.KrWechselAktiv));

                    string[] FundstellenAuftrennen = wirtschaftsgut.FibuKonto.ToString().Split('.');
                    if (FundstellenAuftrennen.Length > 1)
                        wirtschaftsgut.FibuKonto = Convert.ToInt64(FundstellenAuftrennen[0]);

                    wirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wirtschaftsgut.FibuKonto), faktoren);

                    wirtschaftsgut.WgId = konto01 + (zeile01[1].Replace("\"", string.Empty));
                    wirtschaftsgut.Inventarnummer = wirtschaftsgut.WgId;

                    wirtschaftsgut.InventarBezeichnung = zeilenLesen[1].Replace("\"", "").Replace(";", " ");


                    wirtschaftsgut.AKHKDatum = zeilenLesen[2].Replace("\"", "");
                    wirtschaftsgut.Afa_BeginnDatum = wirtschaftsgut.AKHKDatum;

                    wirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(zeilenLesen[4].Replace("\"", "")) * 12;
                    wirtschaftsgut.AKHKEndeWj = Convert.ToDouble(zeilenLesen[6].Replace("\"", ""));


                    double afaZugang = Convert.ToDouble(zeilenLesen[8].Replace("\"", ""));

                    string InventarnummerA = zeilenLesen[0].Replace("\"", "");



                    for (int zeileAnlagenSpiegel = 0; zeileAnlagenSpiegel < listeOriginalAnlagenSpiegel.Count - 1; zeileAnlagenSpiegel++)
                    {
                        try
                        {

                            if (InventarnummerA == listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(0).Replace("\"", ""))
                            {
                                wirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(5).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(6).Replace("\"", ""));

                                inventarentwicklung.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(8).Replace("\"", ""));
                                inventarentwicklung.Akhk_Zuschreibung = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(10).Replace("\"", ""));


                                wirtschaftsgut.StWertWjBeg = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(12).Replace("\"", ""));
                                wirtschaftsgut.StWertWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(14).Replace("\"", ""));

                                wirtschaftsgut.NAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split('\t').ElementAt(13).Replace("\"", ""));
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message + listeOriginalAnlagenSpiegel[zeileAnlagenSpiegel].Split(';').ElementAt(0).Replace("\"", ""));
                        }
                    }


                    inventarentwicklung.Afa_BeginnWj = Convert.ToDouble(zeilenLesen[7].Replace("\"", ""));

                    inventarentwicklung.Afa_Zugang = afaZugang;


                    inventarbewegung.BewegArtNr = "8000";
                    inventarbewegung.BewegArtText = "\"Summe\"";

                    inventarbewegung.StWert = wirtschaftsgut.StWertWjBeg.ToString();

                    // StWert is the year-start book value, but it becomes 0 when AKHKBeginnWj is 0
                    // or when Akhk_Abgang is not 0.
                    if (wirtschaftsgut.AKHKBeginnWj == 0)
                        inventarbewegung.StWert = "0";

                    inventarbewegung.AhkBetrag = wirtschaftsgut.AKHKEndeWj.ToString();
                    inventarbewegung.NAfa = wirtschaftsgut.NAfaWjEnd;
                    inventarbewegung.SAfa = 0;

                    if (inventarentwicklung.Akhk_Abgang != 0)
                        inventarbewegung.StWert = "0";

                    inventarbewegung.FoerderErst = String.Empty;

                    inventarbewegung.Buchungskreis = 0;
                    inventarbewegung.WgId = wirtschaftsgut.WgId;
                    inventarbewegung.BewegKey = "1";
                    // The date is the fiscal-year end, so the Summe movement comes after the
                    // Vortrag, addition, disposal and depreciation movements of the year.
                    inventarbewegung.BewegDatum = faktoren.Wj_Ende;
                    inventarbewegung.BewegArtNr = inventarbewegung.BewegArtNr;
                    inventarbewegung.BewegArtText = inventarbewegung.BewegArtText;
                    inventarbewegung.IntNrBeweg = "1";
                    inventarbewegung.KzIntExt = "i";

                    // The movement is stored without any amount test, so it also exists for assets
                    // whose values are all 0.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
                }
                catch (Exception ex)
                {
                    // OK skips the row, and Cancel ends this last asset step.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + wirtschaftsgut.Inventarnummer + Environment.NewLine
                                            + "Bezeichnung: " + wirtschaftsgut.InventarBezeichnung + Environment.NewLine
                                            + "in Zeile: " + ZeileImportlinie.ToString() + Environment.NewLine + Environment.NewLine
                                            + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine
                                            + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine
                                            + "Meldung: " + Environment.NewLine + ex.Message
                                           , "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        #endregion

        #endregion

        #endregion
    }
}
