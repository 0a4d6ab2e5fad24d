using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    public class DbFibu : IThirdPartyProvider
    {
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung { get { return true; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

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

        public bool chk_SaldenListen_Enabled { get { return false; } }

        public bool chk_SaldenListen_Checked { get { return false; } }
        
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }

        public bool Praefix_Freischalten { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// The export is accepted only when all four file types are present; file names are matched
        /// case-insensitively by substring, so e.g. "old_kontplan.csv" also counts.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var mandstamDatei = "Mandstam";
            var buchbelgDatei = "Buchbelg";
            var perskontDatei = "Perskont";
            var kontplanDatei = "Kontplan";
            var mandstamGefunden = false;
            var buchbelgGefunden = false;
            var perskontGefunden = false;
            var kontplanGefunden = false;
            foreach(string Datei in FremdanbieterInfos)
            {
                var fi = new FileInfo(Datei);
                if (fi.Name.ToLower().Contains(mandstamDatei.ToLower())) mandstamGefunden = true;
                if (fi.Name.ToLower().Contains(buchbelgDatei.ToLower())) buchbelgGefunden = true;
                if (fi.Name.ToLower().Contains(kontplanDatei.ToLower())) kontplanGefunden = true;
                if (fi.Name.ToLower().Contains(perskontDatei.ToLower())) perskontGefunden = true;
            }
            return buchbelgGefunden && mandstamGefunden && perskontGefunden && kontplanGefunden;
        }

       public List<string> EmbeddedProvider()
        {
            var liste = new List<string>();
            var Anbieter1 = "DB-Fibu";
            liste.Add(Anbieter1);
            return liste;
        }
        public bool SetControls(string ProviderName)
        {
            var gefunden = false;
            var liste = EmbeddedProvider();
            foreach (string anbieter in liste)   //Für welche Fremdanbieter ist in der Datenbank eine Konvertierung hinterlegt
            {
                if (anbieter == ProviderName)
                {
                    gefunden = true;
                    break;
                }
            }
            return gefunden;
        }

        #region private Methoden
        /// <summary>
        /// The posting file is parsed once and cached here, so Verdichtungskonten and Buchungen
        /// read the same rows; the path passed on later calls is ignored while the cache is filled,
        /// and nothing in this class clears it, so a second import with the same instance reuses
        /// the first file's rows.
        /// </summary>
        private List<string[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null)
                listeBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            return listeBuchungen;
        }
        private List<string[]> listeBuchungen;
        #endregion

        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            #region Deklarationen

            var check = new Analyse();
            var liste_Mandanten_aus_Zeitraum = new List<Mandantenstamm>();
            FileInfo file_Mandant;
            string fullPath_Mandant;
            var ByteArrayToString = new List<string>();
            var mandant = new Mandantenstamm();

            #endregion
            /////////////////////////////////////////////////////////////////////////////
            //Import Verzeichnis auswertung
            /////////////////////////////////////////////////////////////////////////////
            #region Prüfung der zu konvertierenden Fremdanbieterdateien und beteiligten Toolboxversionen
            if (ErkennungArt == "manuell")
            {
                check.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }
            #endregion
            if (mandant.Result == false)
            {
                if (check.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    liste_Mandanten_aus_Zeitraum.Add(mandant);
                    return liste_Mandanten_aus_Zeitraum;
                }
            }
            else
            {
                //wenn mehr als eine mandstam -Datei vorhanden ist
                List<string> LIST_MANDSTAM = new List<string>();
                // More than one client master file means several fiscal years in the folder, which
                // is reported and returns a client without a number so the caller stops.
                LIST_MANDSTAM = System.IO.Directory.EnumerateFiles(PathZeitraum, "mandstam*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (LIST_MANDSTAM.Count > 1)
                {
                    mandant.Error_AnzahlJahre_Result(LIST_MANDSTAM.Count, NameDerKlasse.Split('.').Last());
                    LIST_MANDSTAM.Clear();
                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    liste_Mandanten_aus_Zeitraum.Add(mandant);
                    return liste_Mandanten_aus_Zeitraum;
                }
                // suche nach mandstam*.csv Datei
                try
                {
                    foreach (var fullPath in System.IO.Directory.EnumerateFiles(PathZeitraum, "MANDSTAM*.csv", SearchOption.AllDirectories))
                    {
                        file_Mandant = new FileInfo(fullPath);
                        fullPath_Mandant = file_Mandant.FullName;
                        try
                        {
                            ByteArrayToString = File.ReadAllLines(fullPath_Mandant, encoding).ToList();
                            // Client data is read by fixed row position, value in the second
                            // column; a shorter file throws and only shows a message, leaving the
                            // client partly filled.
                            mandant.Kurzbezeichnung = ByteArrayToString[0].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Name1 = ByteArrayToString[5].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Name2 = ByteArrayToString[6].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.UstID = ByteArrayToString[3].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Strasse = ByteArrayToString[9].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Plz = ByteArrayToString[8].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Ort = ByteArrayToString[7].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.Telefon1 = ByteArrayToString[11].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.FinanzamtNummer = ByteArrayToString[17].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.SteuerNummer = ByteArrayToString[4].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("/", string.Empty);

                            try
                            {
                                // The chart number is optional: if row 21 is missing or not
                                // numeric, SKR stays unset without a message.
                                mandant.SKR = Convert.ToInt32(ByteArrayToString[21].Split(';').ElementAt(1).Replace("\"", string.Empty)).ToString();
                                mandant.SkrArt = "angeliefert";
                            }
                            catch (Exception) { }

                            mandant.WjBeginnTag = "01";
                            // Fiscal year start and end are read as yyyyMM; the start day is fixed
                            // to 01 and the end day is the last day of the end month, so e.g.
                            // 202307 and 202406 give 01.07.2023 and 30.06.2024.
                            mandant.WjBeginnMonat = ByteArrayToString[1].Split(';').ElementAt(1).Replace("\"", string.Empty).Substring(4, 2);
                            mandant.WjBeginnJahr = ByteArrayToString[1].Split(';').ElementAt(1).Replace("\"", string.Empty).Substring(0, 4);
                            mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                            mandant.Jahr = mandant.WjBeginnJahr;
                            mandant.WjEndeMonat = ByteArrayToString[2].Split(';').ElementAt(1).Replace("\"", string.Empty).Substring(4, 2);
                            mandant.WjEndeJahr = ByteArrayToString[2].Split(';').ElementAt(1).Replace("\"", string.Empty).Substring(0, 4);
                            mandant.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandant.WjEndeJahr), Convert.ToInt32(mandant.WjEndeMonat)).ToString();
                            mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                            mandant.Hauswaehrung = ByteArrayToString[18].Split(';').ElementAt(1).Replace("\"", string.Empty);
                            mandant.PathOriginalFibu = file_Mandant.DirectoryName;
                            mandant.Provider = NameDerKlasse.Split('.').Last(); // Die letzte Wort des Klassennamens
                        }
                        catch (Exception w)
                        {
                            MessageBox.Show(w.Message, "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message);
                }

                try
                {
                    List<string> list_kontplan = new List<string>();
                    List<string> list_kontplan_gfcsv = new List<string>();
                    String muster_konto_kasse = String.Empty;
                    String muster_konto_bank = String.Empty;
                    String muster_konto_vst = String.Empty;
                    String muster_konto_ust = String.Empty;
                    String muster_konto_debitoren = String.Empty;
                    String muster_konto_kreditoten = String.Empty;
                    string muster_konto_edv = String.Empty;

                    // nach Datei kontplan Suchen
                    list_kontplan = System.IO.Directory.EnumerateFiles(PathZeitraum, "kontplan*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list_kontplan.Count > 0)
                    {
                        list_kontplan_gfcsv = File.ReadAllLines(list_kontplan[0], encoding).ToList();

                        // Suche nach muster_konto_kasse
                        for (int i = 0; i < list_kontplan_gfcsv.Count; i++)
                        {
                            if (list_kontplan_gfcsv[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                // The "S" is removed before parsing and the result cut to four
                                // digits, so the sample accounts match the four-digit general
                                // ledger numbers.
                                muster_konto_kasse = list_kontplan_gfcsv[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                muster_konto_kasse = Convert.ToString(Convert.ToInt64(muster_konto_kasse)).Substring(0, 4);
                                break;
                            }
                        }
                        // Suche nach muster_konto_edv
                        for (int i = 0; i < list_kontplan_gfcsv.Count; i++)
                        {
                            if (list_kontplan_gfcsv[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                muster_konto_edv = list_kontplan_gfcsv[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                muster_konto_edv = Convert.ToString(Convert.ToInt64(muster_konto_edv)).Substring(0, 4);
                                break;
                            }
                        }
                        mandant.SkrParameter(mandant, muster_konto_bank, muster_konto_vst, muster_konto_ust, muster_konto_kasse, muster_konto_edv, muster_konto_debitoren, muster_konto_kreditoten);
                    }
                    if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
                    {
                        mandant.Art_Laenge_Sachkonten = "auf 4 gekürzt";
                    }
                    list_kontplan.Clear();
                    list_kontplan_gfcsv.Clear();
                }
                catch (Exception) { }
                try
                {
                    List<string> list_perskont = new List<string>();
                    List<string> list_perskont_gfcsv = new List<string>();
                    String laenge_konto = String.Empty;
                    String aSoll = String.Empty;
                    String aHaben = String.Empty;
                    List<int> personenkonten_longueur = new List<int>();
                    List<int> kredit_longueur = new List<int>();
                    List<int> debit_longueur = new List<int>();

                    // nach Datei perskont Suchen
                    list_perskont = System.IO.Directory.EnumerateFiles(PathZeitraum, "perskont*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list_perskont.Count > 0)
                    {
                        list_perskont_gfcsv = File.ReadAllLines(list_perskont[0], encoding).ToList();
                        for (int i = 0; i < list_perskont_gfcsv.Count; i++)
                        {
                            string konto = list_perskont_gfcsv[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                            // Lengths are measured after leading zeros are dropped, so "0012345"
                            // counts as 5 digits.
                            if (double.TryParse(konto, out double result)) konto = result.ToString();
                            // Only type "d" counts as debtor; every other type counts as creditor.
                            if (list_perskont_gfcsv[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("d")) debit_longueur.Add(konto.Length);
                            else kredit_longueur.Add(konto.Length);
                            personenkonten_longueur.Add(konto.Length);
                        }
                        mandant.Personen_Laengen(mandant, debit_longueur, kredit_longueur, personenkonten_longueur);
                        // Personen_Laengen sets Result false when the lengths do not fit, and the
                        // client is then returned without a number.
                        if (mandant.Result == false)
                        {
                            mandant.Mandantennummer = string.Empty;
                            liste_Mandanten_aus_Zeitraum.Add(mandant);
                            return liste_Mandanten_aus_Zeitraum;
                        }
                        if (!string.IsNullOrEmpty(mandant.LaengePersonenkonten)) mandant.Art_Laenge_Personenkonten = "ermittelt";
                        list_perskont.Clear();
                        list_perskont_gfcsv.Clear();
                        personenkonten_longueur.Clear();
                    }
                } catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // Prüfung ob der aktuelle Mandant im Stammdatenverzeichnis bereits gespeichert ist?
                List<string> LIST_mandstam_gespeichert = new List<string>();
                LIST_mandstam_gespeichert = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (LIST_mandstam_gespeichert.Count > 0)
                {
                    mandant.MandantenstammGespeichert(mandant, LIST_mandstam_gespeichert);
                }
            }
            liste_Mandanten_aus_Zeitraum.Add(mandant);
            return liste_Mandanten_aus_Zeitraum;
        }


        /// <summary>
        /// Converts the selected files in a fixed order: collective accounts first, because
        /// Personenkonten reads Dict_Verdichtung and Buchungen reads the rebuilt skip list; then
        /// general ledger accounts, personal accounts and postings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo Fileinfo;
            var Datei_Perskont = string.Empty;
            var Datei_Kontplan = string.Empty;
            var Datei_Debitoren = string.Empty;
            var Datei_Buchungen = string.Empty;
            // When several files match the same name part, the last one enumerated wins.
            foreach (var fullpath in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                Fileinfo = new FileInfo(fullpath);
                string DateiName = Fileinfo.Name.ToLower();
                if (DateiName.Contains("perskont"))
                {
                    if (faktoren.Chk_Debitoren ||
                       faktoren.Chk_Kreditoren)
                    {
                       Datei_Perskont = Fileinfo.FullName;
                    }
                }
                else if (DateiName.Contains("kontplan"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                       Datei_Kontplan = Fileinfo.FullName;
                    }
                }
                else if (DateiName.Contains("buchbelg"))
                {
                    // The posting file is always remembered for the collective-account pass, even
                    // when postings are not selected, because personal accounts still need their
                    // collective account.
                    Datei_Debitoren = Fileinfo.FullName;
                    if (faktoren.Chk_Buchungen)
                    {
                       Datei_Buchungen = Fileinfo.FullName;
                    }
                }
            }

            if (!string.IsNullOrEmpty(Datei_Debitoren))
            {
                Verdichtungskonten(Datei_Debitoren, faktoren, kontenrahmen_Alt);
            }
            if (!string.IsNullOrEmpty(Datei_Kontplan))
            {
                Sachkonten(Datei_Kontplan, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Datei_Perskont))
            {
                Personenkonten(Datei_Perskont, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(Datei_Buchungen))
            {
                Buchungen(Datei_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        #region Kontenversionierung

		private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Die Konvertierung des DbFibu-Provider unterscheidet sich logisch von TORDEREL-Format-Provider. 
        /// In der Tat verwalten die Verrechnungskonten die "Verdichtungskonen" für die Kundenkonten.
        /// Eine Liste von "skip konten" sollte überschrieben werden von diesen Verdichtungskonten im Rahmen der Übernahme des Mandanten von DbFibu!
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            #region Deklarationen
            var listeBuchung = GetBuchungen(path);
            #endregion
            // The skip list is rebuilt from the posting file alone: every default skip account is
            // dropped and replaced by the four-digit collective accounts found in column 18, so
            // Buchungen skips postings on exactly those accounts.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            foreach (string[] content in listeBuchung)
            {
                string KontoNr = "0";
                string sldVkto = "0";
                #region try - Datensätze durchlaufen
                try
                {
                    // Only personal-account rows (type other than "S") carry a collective account;
                    // general ledger rows keep both values at "0" and are then ignored by the
                    // non-zero check below.
                    if (content[1].Replace("\"", "") != "S")
                    {
                        KontoNr = Convert.ToInt64(content[0].Replace("\"", "")).ToString();
                        sldVkto = Convert.ToInt64(content[18].Replace("\"", "")).ToString();
                        // The collective account is cut to its first four digits to match the
                        // four-digit general ledger numbers built in Sachkonten, e.g. 14000000
                        // becomes 1400; a value shorter than four digits throws and the row is
                        // skipped silently.
                        sldVkto = sldVkto.Substring(0, 4);
                    }

                    if (Convert.ToInt64(sldVkto) != 0)
                    {
                        // The first collective account seen for a personal account wins; later
                        // postings with a different value for the same account are ignored.
                        if (!Dict_Verdichtung.ContainsKey(KontoNr))
                        {
                            Dict_Verdichtung.Add(KontoNr, sldVkto);
                        }
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(sldVkto))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(sldVkto, 0);
                        }
                    }
                }
                catch (Exception) { }
                #endregion
            }
        }
        #endregion Kontenversionierung

        #region Import
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Liste aus der Datei erstellen
            var listeBuchung = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            #endregion
            int counterZeile = 0;

            #region foreach - Datensätze aus der Datei durchlaufen
            foreach (var zeile in listeBuchung)
            {
                counterZeile++;
                Sachkonto stammsachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    stammsachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammsachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammsachkonto.TypKonto = "S";
                    // General ledger numbers are always cut to their first four digits, which
                    // matches the four-digit account length set in
                    // MandantenstammAusWirtschaftsjahr; a number with fewer than four characters
                    // throws and goes to ErrorResult.
                    stammsachkonto.AltKonto = zeile[0].Replace("\"", "").Substring(0, 4);
                    // The double round trip drops leading zeros, e.g. "0480" becomes "480", so the
                    // number matches the keys used by the chart-of-accounts converter.
                    if (double.TryParse(stammsachkonto.AltKonto, out double result)) stammsachkonto.AltKonto = result.ToString();
                    stammsachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammsachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // A non-numeric result means the account could not be mapped; without a chart
                    // change it is listed for the user, with a chart change it is dropped
                    // silently.
                    if (double.TryParse(stammsachkonto.KONTO, out double result_ab) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            stammsachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammsachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }
                    stammsachkonto.KURZBEZ = zeile[2].Replace("\"", "").TrimEnd();
                    stammsachkonto.BEZEICHNUNG = zeile[2].Replace("\"", "").TrimEnd();
                    // A dot in the converted number marks a sub-account: the part before the dot
                    // becomes the main account and the part after it the sub-account, e.g.
                    // "4400.1" gives account 4400 and sub-account 1, and the name is moved to the
                    // sub-account.
                    string[] Konto_Modulo = stammsachkonto.KONTO.Split('.');
                    if (Konto_Modulo.Length > 1)
                    {
                        stammsachkonto.KONTO = Konto_Modulo[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Konto_Modulo[1], stammsachkonto.BEZEICHNUNG, Konto_Modulo[0]);
                        stammsachkonto.KURZBEZ = string.Empty;
                        stammsachkonto.BEZEICHNUNG = string.Empty;
                    }
                    if (double.TryParse(stammsachkonto.KONTO, out double zahl)) stammsachkonto.Sachkonto_Nummern_Erweitern(stammsachkonto, faktoren);

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammsachkonto);
                    if (unterkonto.SATZARTUKTO == "UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                }
                #region catch (Exception ex)
                catch (Exception ex)
                {
                    // ErrorResult decides whether to go on: "OK" skips the faulty row, anything
                    // else stops the whole general ledger import, leaving the sorting below
                    // undone.
                    if (stammsachkonto.ErrorResult(ex, counterZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
                #endregion
            }
            #endregion

            #region Dinge noch entfernen | z.B. doppelte Konten + Verwendung im Rahmen einer Konvertierung
            listeBuchung.Clear();
            // Distinct compares entries as defined by Sachkonto; sorting then needs every KONTO to
            // be numeric, or the conversion throws here.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            #endregion
        }
        private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Liste aus der Datei erstellen
            var listeBuchung = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            #endregion
            int counterZeile = 0;
            #region foreach - Datensätze aus der Datei durchlaufen
            foreach (var zeile in listeBuchung)
            {
                counterZeile++;
                Personenkonto stammkonto = new Personenkonto();
                try
                {
                    stammkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    stammkonto.TypKonto = zeile[1].Replace("\"", "");
                    stammkonto.AltKonto = zeile[0].Replace("\"", "");
                    // Leading zeros are dropped the same way as in Verdichtungskonten, so AltKonto
                    // matches the keys of Dict_Verdichtung looked up below.
                    if (double.TryParse(stammkonto.AltKonto, out double result)) stammkonto.AltKonto = result.ToString();
                    stammkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammkonto.AltKonto, faktoren.KrWechselAktiv);

                    if (double.TryParse(stammkonto.KONTO, out double result_ab) == false)
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            stammkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }
                    else
                    {
                        #region Multiplikator

                        // The multiplier widens personal-account numbers to the new length, e.g.
                        // 12345 times 10 gives 123450; a factor of 0 or 1 leaves the number
                        // unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            stammkonto.KONTO = Convert.ToString(Convert.ToInt64(stammkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        #endregion
                    }
                    // The number must lie between the first debtor and the last creditor account
                    // of the new chart; out-of-range accounts are listed when the user confirms,
                    // otherwise the whole personal-account import stops.
                    if (Convert.ToInt64(stammkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (stammkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammkonto);
                            continue;
                        }
                        return;
                    }

                    stammkonto.BEZEICHNUNG = zeile[2].Replace("\"", "").TrimEnd();
                    stammkonto.KURZBEZ = zeile[2].Replace("\"", "").TrimEnd();
                    stammkonto.BEZEICHNUNG2 = zeile[3].Replace("\"", "").TrimEnd();
                    stammkonto.USTID = zeile[4].Replace("\"", "").TrimEnd();
                    stammkonto.STRASSE = zeile[5].Replace("\"", "").TrimEnd();
                    stammkonto.POSTFACH = zeile[6].Replace("\"", "").TrimEnd();
                    stammkonto.PLZ = zeile[7].Replace("\"", "").TrimEnd();
                    stammkonto.LAND = zeile[8].Replace("\"", "").TrimEnd();
                    stammkonto.ORT = zeile[9].Replace("\"", "").TrimEnd();

                    var VERDICHTKONTO = string.Empty;
                    if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(stammkonto.AltKonto).ToString()))
                    {
                        VERDICHTKONTO = Dict_Verdichtung[Convert.ToInt64(stammkonto.AltKonto).ToString()];
                    }
                    stammkonto.VERDICHTKONTO = VERDICHTKONTO;
                    // An account without a collective account passes an empty string to the
                    // converter.
                    stammkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    // Every type other than "D" is filed as a creditor, so an unexpected type
                    // letter ends up in the creditor list.
                    if (stammkonto.TypKonto == "D")
                    {
                        stammkonto.TypKonto = "D";
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammkonto);
                    }
                    else
                    {
                        stammkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammkonto);
                    }
                }
                #region catch (Exception ex)
                catch (Exception ex)
                {
                    if (stammkonto.ErrorResult(ex, counterZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
                #endregion
            }
            #endregion

            #region Dinge noch entfernen | z.B. doppelte Konten + Verwendung im Rahmen einer Konvertierung
            listeBuchung.Clear();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            #endregion
        }
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int counterZeile = 0;
            var listeBuchung = GetBuchungen(path);
            #region foreach - Datensätze aus der Datei durchlaufen
            foreach (var zeile in listeBuchung)
            {
                counterZeile++;
                Buchung buchungssatz = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                #region try - Datensätze durchlaufen
                try
                {
                    buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchungssatz.TypKonto = zeile[1].Replace("\"", "");
                    buchungssatz.AltKonto = zeile[0].Replace("\"", "");
                    // General ledger numbers are cut to four digits exactly as in Sachkonten, so
                    // postings find the converted accounts; personal numbers keep their full
                    // length.
                    if (buchungssatz.TypKonto == "S") buchungssatz.AltKonto = buchungssatz.AltKonto.Substring(0,4);
                    if (double.TryParse(buchungssatz.AltKonto, out var result_altkonto)) buchungssatz.AltKonto = result_altkonto.ToString();
                    var ist_skipkonto = false;
                    if (double.TryParse(buchungssatz.AltKonto, out double result))
                    {
                        // The skip check uses the number without leading zeros, matching the keys
                        // written by Verdichtungskonten; postings on a collective account are left
                        // out because the personal-account postings already carry those amounts.
                        ist_skipkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungssatz.AltKonto).ToString());
                    }
                    else
                    {
                        ist_skipkonto = kontenrahmen_Alt.SkipKonto_Check(buchungssatz.AltKonto);
                    }
                    if (ist_skipkonto)
                    {
                        continue;
                    }
                    buchungssatz.KONTO = buchungssatz.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchungssatz.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungssatz);
                        continue;
                    }
                    // Column 11 is read as yyyyMM..., so characters 4 to 5 give the period, which
                    // BuchungsMonat turns into the posting date.
                    buchungssatz.WjMonat = Convert.ToInt32(zeile[11].Replace("\"", "").Substring(4, 2));
                    buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungssatz.WjMonat)).ToShortDateString();
                    buchungssatz.KaldenderJahrMonat = DateTime.Parse(buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                    buchungssatz.KaldenderJahrJahr = DateTime.Parse(buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                    buchungssatz.BELEGNR = zeile[8].Replace("\"", "");
                    // Column 12 style dates are not used here; column 9 is read as yyyyMMdd, e.g.
                    // "20230415" gives 15.04.2023.
                    var BelegJahr = zeile[9].Replace("\"", "").Substring(0, 4);
                    var BelegMonat = zeile[9].Replace("\"", "").Substring(4, 2);
                    var BelegTag = zeile[9].Replace("\"", "").Substring(6, 2);
                    buchungssatz.BELEGDATUM = BelegTag + "." + BelegMonat + "." + BelegJahr;
                    buchungssatz.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungssatz.BELEGDATUM), faktoren);
                    buchungssatz.BUCH_USTID = zeile[17].Replace("\"", "");
                    #region Kost1
                    buchungssatz.KOST1 = zeile[19].Replace("\"", "");
                    if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchungssatz.KOST1))
                    {
                        buchungssatz.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchungssatz.KOST1];
                    }
                    buchungssatz.GKOST1 = buchungssatz.KOST1;
                    #endregion
                    buchungssatz.BUCHUNGSTEXT = zeile[12].Replace("\"", "").Replace(";", string.Empty);
                    buchungssatz.BUCHUNGSKREIS = Convert.ToInt32(zeile[21].Replace("\"", ""));
                    buchungssatz.BetragSoll = Convert.ToDouble(zeile[23].Replace("\"", ""));
                    buchungssatz.BetragHaben = Convert.ToDouble(zeile[24].Replace("\"", ""));
                    buchungssatz.BETRAG = Convert.ToDouble(zeile[25].Replace("\"", ""));
                    // Zero-amount postings are dropped before any counter account is set.
                    if (buchungssatz.BETRAG == 0)
                    {
                        continue;
                    }
                    // Lines whose text contains "eb-wert" are opening balances: the amount moves
                    // into the balance brought forward, debit and credit are cleared, and the
                    // counter account is the new chart's carry-forward account for the account
                    // type, with posting key 7.
                    if (buchungssatz.BUCHUNGSTEXT.ToLower().Contains("eb-wert"))
                    {
                        if (buchungssatz.TypKonto == "S")
                        {
                            buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            buchungssatz.BUCHUNGSSL = "7";
                            buchungssatz.BetragSaldovortrag = buchungssatz.BETRAG;
                            buchungssatz.BetragSoll = 0;
                            buchungssatz.BetragHaben = 0;
                        }
                        else if (buchungssatz.TypKonto == "D")
                        {
                            buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            buchungssatz.BUCHUNGSSL = "7";
                            buchungssatz.BetragSaldovortrag = buchungssatz.BETRAG;
                            buchungssatz.BetragSoll = 0;
                            buchungssatz.BetragHaben = 0;
                        }
                        else if (buchungssatz.TypKonto == "K")
                        {
                            buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            buchungssatz.BUCHUNGSSL = "7";
                            buchungssatz.BetragSaldovortrag = buchungssatz.BETRAG;
                            buchungssatz.BetragSoll = 0;
                            buchungssatz.BetragHaben = 0;
                        }
                        else
                        {
                            // An opening balance with an unknown account type is posted like a
                            // normal line against the clearing account.
                            buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            buchungssatz.BUCHUNGSSL = "4";
                        }
                    }
                    else
                    {
                        // All ordinary postings go against the single clearing account with key 4,
                        // which matches the preparation type "Verrechnungskonto".
                        buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungssatz.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchungssatz);
                }
                #endregion
                #region catch (Exception ex)
                catch (Exception ex)
                {
                    if (buchungssatz.ErrorResult(ex, counterZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
                #endregion
            }
            #endregion
        }
        #endregion
    }
}
