/*
 * Turns one audit-data export folder into converter records in two phases.
 * MandantenstammAusWirtschaftsjahr reads the client's name and location from the DataSupplier
 * entry of the single index.xml. DatenEinlesen first calls DatenfelderErmitteln, which maps each
 * column name of the fb-daten table to its position and stores that map in Dict_Buchungen. It then
 * sends the same fb-daten CSV through Kontenstamm, which builds account master lists, and through
 * Verrechnungskonto_Buchungen, which builds postings. Both readers depend on that map, and
 * Kontenstamm refills kontenrahmen_Alt.dictSkipkonten before any postings are read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{

    /// <summary>
    /// Keeps no import state beyond its settable properties. Every result is written into the
    /// ThirdPartyProvidersImport, Faktoren and Kontenrahmen objects that callers pass in.
    /// </summary>
    class CsbSystem : IThirdPartyProvider
    {
        /// <summary>
        /// Names the preparation mode that Verrechnungskonto_Buchungen carries out: every ordinary
        /// posting line is booked against Faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// These constants fix the options the form offers for this source. Postings, debtors,
        /// creditors, general ledger and financial accounting are enabled and preselected. The
        /// client option is preselected but cannot be changed. Assets, open-item lists and balance
        /// lists stay off, and all prefix handling is disabled with prefix values of 0.
        /// </summary>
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
        public bool FreieFelder => true;
        /// <summary>
        /// Code page 1252 is passed to Faktoren.PrepareData by both CSV readers. Because the
        /// property has a setter, a caller can change it before DatenEinlesen runs.
        /// </summary>
        public Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        public bool skipKonten_Standard => false;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// Uses the type's ToString, which yields the full type name unless overridden. Callers
        /// keep only its last dot-separated segment, so
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.CsbSystem" becomes "CsbSystem".
        /// </summary>
        public string NameDerKlasse => this.ToString();

        /// <summary>
        /// Claims an import only when the offered paths include both parts of the export. Either
        /// file alone returns false, and so does an empty sequence.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string datenDatei = "fb-daten";
            string indexDatei = "index.xml";


            bool datenVorhanden = false;
            bool indexVorhanden = false;
            foreach (string fremdanbieterInfo in FremdanbieterInfos)
            {
                FileInfo fileInfo = new FileInfo(fremdanbieterInfo);
                // "fb-daten" only has to appear somewhere in the lower-cased file name, while the
                // index file name must match "index.xml" exactly. Both checks ignore case.
                if (fileInfo.Name.ToLower().Contains(datenDatei))
                {
                    datenVorhanden = true;
                }

                if (fileInfo.Name.ToLower().Equals(indexDatei))
                {
                    indexVorhanden = true;
                }
            }

            return datenVorhanden & indexVorhanden;
        }

        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "CSB-System" };
        }

        /// <summary>
        /// Returns true only when ProviderName matches an entry from EmbeddedProvider exactly and
        /// with the same case, here "CSB-System".
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool gefunden = false;


            foreach (string provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    gefunden = true;
                    break;
                }

            }

            return gefunden;
        }
        /// <summary>
        /// Builds a one-element list describing the client. In manual mode the folder is checked
        /// first. The record is filled from index.xml, and the last step lets dtb_mandant2.csv
        /// override it.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(
              string ProviderName,
              string PathZeitraum,
              string ErkennungArt,
              Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstammList = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            
            // In manual mode FremdanbieterCheckManuell decides mandantenstamm.Result. In any other
            // mode the folder is accepted without a check.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // A failed check ends early with an empty client number only when ErrorResult answers
            // "OK". Any other answer skips index.xml and goes on to the dtb_mandant2.csv step
            // below.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammList.Add(mandantenstamm);
                    return mandantenstammList;
                }
            }
            else
            {
                string indexDatei = "index.xml";
                // Searches every subfolder, because the export may sit at any depth below
                // PathZeitraum.
                List<string> indexDateien = Directory.EnumerateFiles(PathZeitraum, indexDatei, SearchOption.AllDirectories).ToList();
                // More than one index.xml means several exports lie in the folder. The record is
                // returned with Result false and an empty client number, after the error has been
                // reported through Error_AnzahlJahre_Result.
                if (indexDateien.Count > 1)
                {
                    mandantenstamm.Error_AnzahlJahre_Result(indexDateien.Count, NameDerKlasse.Split(new char[] { '.' }).Last()).ToString();
                    indexDateien.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammList.Add(mandantenstamm);
                    return mandantenstammList;
                }

                try
                {
                    string indexPfad = indexDateien.First();
                    // DirectoryInfo is built from the file path, so Parent is the folder that
                    // holds index.xml. The existence check below looks again at that same file,
                    // and the folder is stored as PathOriginalFibu.
                    DirectoryInfo directoryInfo = new DirectoryInfo(indexPfad);
                    directoryInfo = directoryInfo.Parent;

                    if (File.Exists(Path.Combine(directoryInfo.FullName, indexDatei)))
                    {
                        FileInfo fileInfo = new FileInfo(directoryInfo.FullName);
                        List<string> stringList = new List<string>();
                        XmlDocument xmlDocument = new XmlDocument();
                        xmlDocument.Load(indexPfad);
                        // Every DataSupplier element is read. Its InnerXml has child tags such as
                        // <Name>A &amp; B</Name><Location>X</Location><Comment>C</Comment>.
                        XmlNodeList elementsByTagName = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int index = 0; index < elementsByTagName.Count; ++index)
                        {
                            // Removing "/" turns each closing tag into a copy of its opening tag,
                            // so the next split can cut on opening tags alone. Slashes inside the
                            // values are removed as well.
                            stringList.Add(elementsByTagName[index].InnerXml.Replace("/", ""));
                        }

                        for (int index1 = 0; index1 < stringList.Count; ++index1)
                        {
                            string[] separator = new string[3]
                            {
                            "<Name>",
                            "<Location>",
                            "<Comment>"
                            };
                            // For the sample above the split gives ["", "A &amp; B", "", "X", "",
                            // "C", ""]. The name is at index 1, the location at 3 and the comment
                            // at 5.
                            string[] teile = stringList[index1].Split(separator, StringSplitOptions.None);
                            // The XML-escaped ampersand stays escaped in InnerXml, so "&amp;" is
                            // replaced by "und". "A &amp; B" becomes "A und B".
                            string name = teile[1].Replace("&amp;", "und");
                            string ort = teile[3];
                            string kommentar = teile[5];
                            
                            // Each DataSupplier overwrites the same record, so when several are
                            // present the last one wins.
                            mandantenstamm.Name1 = name;
                            mandantenstamm.Kurzbezeichnung = name;
                            mandantenstamm.Ort = ort;
                            mandantenstamm.PathOriginalFibu = directoryInfo.FullName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Load or parse errors are shown to the user, and the record is returned as
                    // failed.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    mandantenstamm.Result = false;
                }
            }

            // A dtb_mandant2.csv anywhere under the folder is passed to MandantenstammGespeichert.
            // This runs on every path that reaches this point, including the failed-check path.
            List<string> mandantDateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (mandantDateien.Count > 0)
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandantDateien);
            mandantenstammList.Add(mandantenstamm);

            return mandantenstammList;
        }

        /// <summary>
        /// Entry point for reading the data. The column map has to be built before either reader
        /// runs, and the account masters are read before the postings.
        /// </summary>
        public void DatenEinlesen(
              ThirdPartyProvidersImport thirdPartyProvidersImport,
              Faktoren faktoren,
              Kontenrahmen kontenrahmen_Alt,
              Kontenrahmen kontenrahmen_Neu)
        {
            string path = string.Empty;
            // Each file whose name contains "fb-daten" overwrites path, so with several matches
            // the last one enumerated is used. If none is found, no master data and no postings
            // are read.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo fileInfo = new FileInfo(file);
                if (fileInfo.Name.ToLower().Contains("fb-daten"))
                    path = fileInfo.FullName;
            }

            // Always runs and always replaces Dict_Buchungen. Both readers below look up every
            // column through this map.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            // Kontenstamm clears and refills kontenrahmen_Alt.dictSkipkonten with collective
            // accounts. It must run before Verrechnungskonto_Buchungen, which asks the same
            // Kontenrahmen through SkipKonto_Check whether to skip an account.
            if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
            {
                if (!string.IsNullOrEmpty(path))
                    Kontenstamm(path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else if (faktoren.Chk_Buchungen && !string.IsNullOrEmpty(path))
            {
                SammelkontenErmitteln(path, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (faktoren.Chk_Buchungen)
            {
                if (!string.IsNullOrEmpty(path))
                {
                    Verrechnungskonto_Buchungen(path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
        }

        /// <summary>
        /// Builds a map from column name to zero-based column position from the index.xml
        /// description of the fb-daten table. Failures are reported in message boxes and leave the
        /// map empty or partial.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // A fresh map on each call, so columns from an earlier import never leak into this
            // one.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            string indexDatei = "index.xml";
            List<string> indexDateien = Directory.EnumerateFiles(faktoren.Path_Import, indexDatei, SearchOption.AllDirectories).ToList();
            if (indexDateien.Count > 0)
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(indexDateien.First());
                directoryInfo = directoryInfo.Parent;
                if (File.Exists(Path.Combine(directoryInfo.FullName, indexDatei)))
                {
                    XmlDocument xmlDocument = new XmlDocument();
                    try
                    {
                        xmlDocument.Load(Path.Combine(directoryInfo.FullName, indexDatei));
                        // Examines every Table element under Media at any depth. Only tables whose
                        // URL names the fb-daten file are used.
                        foreach (XmlNode selectNode in xmlDocument.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((selectNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fb-daten"))
                            {
                                try
                                {
                                    int spalte = 0;
                                    // The child nodes of VariableLength are taken in document
                                    // order, and that order is taken as the column order of the
                                    // CSV.
                                    foreach (XmlNode childNode in selectNode.SelectSingleNode("VariableLength").ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element makes this line
                                            // throw. The continue below then skips that child
                                            // without advancing spalte, so it gets no position.
                                            datenfeld.Feld = childNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Duplicate names keep their first position, but spalte still
                                        // advances. With Konto, Kontenbezeichnung_1 and Konto, the
                                        // map holds Konto→0 and Kontenbezeichnung_1→1, and
                                        // position 2 gets no name.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, spalte);
                                        }

                                        ++spalte;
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
                        // A missing or malformed index.xml is reported here. The method still
                        // returns normally, and the empty-map message below follows.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

            }

            // An empty map triggers one more message, but callers go on. Every TryGetValue then
            // fails, so the readers add nothing or leave fields unset.
            if (thirdPartyProvidersImport.Dict_Buchungen.Count != 0)
                return;
            MessageBox.Show("Es konnten keine Buchungsinformationen aus der index.xml ausgelesen werden. Bitte erstellen Sie eine GDPdU Ausgabe nur für die Finanzbuchhaltung.", "Fehler in den Daten", MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }

        /// <summary>
        /// Builds only the skip accounts from the collective accounts of the personal accounts,
        /// for when postings are read without master data.
        /// </summary>
        private void SammelkontenErmitteln(string path, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            kontenrahmen_Alt.dictSkipkonten.Clear();

            int kontoIndex, sammelIndex;
            if (!thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out kontoIndex) || !thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out sammelIndex) || !thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("Sammelkonten-Bezeichnung"))
                return;

            foreach (string[] felder in Faktoren.PrepareData(path, new string[] { ";" }, encoding))
            {
                if (felder.Length <= Math.Max(kontoIndex, sammelIndex) || felder[kontoIndex].Replace("\"", "").Length != 5)
                    continue;

                string sammelkonto = felder[sammelIndex].Replace("\"", "");
                if (!string.IsNullOrEmpty(sammelkonto) && !kontenrahmen_Alt.dictSkipkonten.ContainsKey(sammelkonto))
                    kontenrahmen_Alt.dictSkipkonten.Add(sammelkonto, 0);
            }
        }

        /// <summary>
        /// Reads every fb-daten row as account master data. Account numbers five characters long
        /// become debtors or creditors, and all others become general ledger accounts. Converted
        /// numbers are de-duplicated, and the lists are sorted numerically at the end.
        /// </summary>
        private void Kontenstamm(
      string path,
      Faktoren faktoren,
      Kontenrahmen kontenrahmen_Alt,
      ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Cleared at the start so that only collective accounts from this file are collected.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // Each row comes back as the fields split on ";". The same file is read again later
            // for postings.
            List<string[]> zeilen = Faktoren.PrepareData(path, new string[1]
            {
        ";"
            }, encoding);
            // One set of converted numbers shared by debtors, creditors and general ledger
            // accounts. The first record to claim a number keeps it, and later rows of any kind
            // with that number are dropped.
            Dictionary<string, int> vergebeneKonten = new Dictionary<string, int>();
            int zaehler = 0;
            foreach (string[] felder in zeilen)
            {
                Sachkonto sachkonto = new Sachkonto();
                Personenkonto personenkonto = new Personenkonto();
                Unterkonto unterkonto = new Unterkonto();
                // 1-based row counter, passed to ErrorResult so that a failing row can be named.
                ++zaehler;
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int spalte;
                    // Without a "Konto" column no row yields anything.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out spalte))
                    {
                        // Quotes are stripped from every field because values arrive enclosed in
                        // double quotes.
                        sachkonto.AltKonto = felder[spalte].Replace("\"", "");
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontenbezeichnung_1", out spalte))
                        {
                            sachkonto.KURZBEZ = felder[spalte].Replace("\"", "");
                            sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                        }

                        // The raw account number's length decides its kind. "12345" is treated as
                        // a personal account, and "1200" or "440000" as general ledger accounts.
                        if (sachkonto.AltKonto.Length == 5)
                        {
                            personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            personenkonto.AltKonto = sachkonto.AltKonto;
                            // Without a "Sammelkonten-Bezeichnung" column, five-character accounts
                            // produce neither a debtor nor a creditor.
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonten-Bezeichnung", out spalte))
                            {
                                string sammelkontenBezeichnung = felder[spalte].Replace("\"", "");
                                // A collective-account designation containing "kundenforderungen"
                                // or "forderungen aus lieferung und leist" (case-insensitive)
                                // makes the account a debtor. Every other designation leads to the
                                // creditor branch.
                                if (sammelkontenBezeichnung.ToLower().Contains("kundenforderungen") || sammelkontenBezeichnung.ToLower().Contains("forderungen aus lieferung und leist"))
                                {
                                    double altKontoZahl;
                                    // Round-tripping through double drops leading zeros, so
                                    // "01234" becomes "1234" before the chart-of-accounts
                                    // conversion. Non-numeric values are kept unchanged.
                                    if (double.TryParse(personenkonto.AltKonto, out altKontoZahl))
                                        personenkonto.AltKonto = altKontoZahl.ToString();
                                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                    double kontoZahl;
                                    // A converted number that is not numeric skips the row. It is
                                    // listed as rejected only when no chart-of-accounts change is
                                    // active.
                                    if (!double.TryParse(personenkonto.KONTO, out kontoZahl))
                                    {
                                        if (!faktoren.KrWechselAktiv)
                                        {
                                            personenkonto.Abgelehnt = true;
                                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        }
                                        continue;
                                    }

                                    // Only multipliers above 1 are applied. For example, 12345
                                    // with multiplier 10 becomes 123450.
                                    if (faktoren.Multiplikator_Personenkonten > 1L)
                                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                    // The result must lie between the first new debtor number and
                                    // the last new creditor number. When the user confirms the
                                    // dialog, the account is only noted and skipped. Any other
                                    // answer ends the whole method, so the sorting at the end does
                                    // not run.
                                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                    {
                                        if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                        {
                                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                            continue;
                                        }
                                        return;
                                    }

                                    personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                                    personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST-ID", out spalte))
                                        personenkonto.USTID = felder[spalte].Replace("\"", "");
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out spalte))
                                    {
                                        personenkonto.VERDICHTKONTO = felder[spalte].Replace("\"", "");
                                        // The raw collective account is recorded once in
                                        // dictSkipkonten. Empty values are not recorded.
                                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO) && !kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                                    }

                                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                        // Only the part before the first dot of the converted
                                        // collective account is kept. "1400.01" becomes "1400".
                                        string[] kontoTeile = personenkonto.VERDICHTKONTO.Split('.');
                                        if (kontoTeile.Length > 1)
                                            personenkonto.VERDICHTKONTO = kontoTeile[0];
                                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                                    }

                                    // The debtor is added only if no earlier record of any kind
                                    // has the same converted number.
                                    if (!vergebeneKonten.ContainsKey(personenkonto.KONTO))
                                    {
                                        vergebeneKonten.Add(personenkonto.KONTO, 0);
                                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                                    }
                                }
                                else
                                {
                                    // The creditor path repeats the debtor steps: normalize,
                                    // convert, check the range, read the collective account, then
                                    // add to ListeStammKreditoren.
                                    double altKontoZahl;
                                    if (double.TryParse(personenkonto.AltKonto, out altKontoZahl))
                                        personenkonto.AltKonto = altKontoZahl.ToString();
                                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                    double kontoZahl;
                                    if (!double.TryParse(personenkonto.KONTO, out kontoZahl))
                                    {
                                        if (!faktoren.KrWechselAktiv)
                                        {
                                            personenkonto.Abgelehnt = true;
                                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        }
                                        continue;
                                    }

                                    if (faktoren.Multiplikator_Personenkonten > 1L)
                                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                    if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                    {
                                        if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                        {
                                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                            continue;
                                        }
                                        return;
                                    }

                                    personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                                    personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST-ID", out spalte))
                                        personenkonto.USTID = felder[spalte].Replace("\"", "");
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out spalte))
                                    {
                                        personenkonto.VERDICHTKONTO = felder[spalte].Replace("\"", "");
                                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO) && !kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                                    }

                                    if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                        string[] kontoTeile = personenkonto.VERDICHTKONTO.Split('.');
                                        if (kontoTeile.Length > 1)
                                            personenkonto.VERDICHTKONTO = kontoTeile[0];
                                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                                    }

                                    if (!vergebeneKonten.ContainsKey(personenkonto.KONTO))
                                    {
                                        vergebeneKonten.Add(personenkonto.KONTO, 0);
                                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // General ledger path. The number is normalized in the same way but
                            // converted with the general-ledger chart mapping.
                            double altKontoZahl;
                            if (double.TryParse(sachkonto.AltKonto, out altKontoZahl))
                                sachkonto.AltKonto = altKontoZahl.ToString();
                            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                            double kontoZahl;
                            // A non-numeric result always skips the row. It is listed as rejected
                            // only when no chart-of-accounts change is active.
                            if (!double.TryParse(sachkonto.KONTO, out kontoZahl))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                    continue;
                                }

                                if (faktoren.KrWechselAktiv)
                                    continue;
                            }

                            // A converted number with a dot carries a subaccount. "4400.2" becomes
                            // main account "4400", and subaccount "2" is registered under the
                            // mandant and fiscal-year start with this row's designation. The
                            // designation is then cleared on the main account.
                            string[] kontoTeile = sachkonto.KONTO.Split('.');
                            if (kontoTeile.Length > 1)
                            {
                                sachkonto.KONTO = kontoTeile[0];
                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoTeile[1], sachkonto.BEZEICHNUNG, kontoTeile[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }

                            if (!vergebeneKonten.ContainsKey(sachkonto.KONTO))
                            {
                                vergebeneKonten.Add(sachkonto.KONTO, 0);
                                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            }
                            // The subaccount is kept only when UnterkontoSachkontoErmitteln has
                            // marked it with SATZARTUKTO "UK". Otherwise the record stays unused.
                            if (unterkonto.SATZARTUKTO == "UK")
                            {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The failing row is reported with its number. An "OK" answer skips the row,
                    // and any other answer stops reading and skips the sorting.
                    if (sachkonto.ErrorResult(ex, zaehler).ToString() == "OK")
                        continue;
                    return;
                }
            }
            zeilen.Clear();
            // Sorting by the Int64 value of KONTO puts "900" before "1200", which string order
            // would reverse.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }



        /// <summary>
        /// Reads every fb-daten row again, this time as a posting. Rows on skipped or rejected
        /// accounts and rows with a zero amount are left out. The offset account is then set to the
        /// debtor, creditor or general-ledger opening-balance account, or to the transfer account.
        /// </summary>
        private void Verrechnungskonto_Buchungen(
            string path,
            Faktoren faktoren,
            Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> zeilen = Faktoren.PrepareData(path, new string[1]
            {
        ";",
            }, encoding);

            int zaehler = 0;
            foreach (string[] felder in zeilen)
            {
                // A fresh Buchung and Unterkonto for each row, so values from an earlier row never
                // carry over.
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                string belegart = string.Empty;

                string Sammelkonten_Bezeichnung = string.Empty;
                ++zaehler;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int spalte;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out spalte))
                    {
                        buchung.AltKonto = felder[spalte].Replace("\"", "");

                        double altKonto;
                        // Leading zeros are dropped in the same way Kontenstamm does it, so
                        // "01234" becomes "1234".
                        if (double.TryParse(buchung.AltKonto, out altKonto))
                            buchung.AltKonto = altKonto.ToString();

                        bool skipKonto = false;
                        // Numeric accounts are checked in their Int64 form. Non-numeric ones are
                        // checked as they stand.
                        if (double.TryParse(buchung.AltKonto, out double _))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // A skipped account yields no posting and no rejection entry.
                        if (!skipKonto)
                        {
                            // Ermitteln_Konto gets the new account number and may set Abgelehnt.
                            // Rejected rows go to the notice list in the else branch below.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (!buchung.Abgelehnt)
                            {
                                // The raw offset account goes to BU_FREIESFELD1, which selects the
                                // opening-balance cases below. Its converted form goes to
                                // BU_FREIESFELD2, which some of those cases use as the posting
                                // account.
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out spalte))
                                {
                                    buchung.AltGegenkonto = felder[spalte].Replace("\"", "");
                                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out spalte))
                                    buchung.SortNumber = felder[spalte].Replace("\"", "");
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out spalte))
                                {
                                    string periode = felder[spalte].Replace("\"", string.Empty);
                                    // An integer period has "00" replaced by "1", so "00" gives
                                    // month 1 and "12" stays 12. A non-integer value falls back to
                                    // month 1.
                                    if (int.TryParse(periode, out int _))
                                    {
                                        buchung.WjMonat = Convert.ToInt32(felder[spalte].Replace("\"", string.Empty).Replace("00", "1"));
                                    }
                                    else
                                    {
                                        buchung.WjMonat = 1;
                                    }
                                    // The booking date comes from the fiscal-year month through
                                    // Faktoren.BuchungsMonat. The calendar month and year are then
                                    // read back from that date string.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out spalte))
                                {
                                    // The document date is split on "/" and rejoined with dots in
                                    // the same part order, and a two-digit year gets the prefix
                                    // "20". "31/12/23" becomes "31.12.2023" and is parsed with the
                                    // current culture.
                                    string[] datumTeile = felder[spalte].Replace("\"", "").Split('/');
                                    string tag = datumTeile[0];
                                    string monat = datumTeile[1];
                                    string jahr = datumTeile[2];
                                    if (jahr.Length == 2)
                                        jahr = "20" + jahr;
                                    buchung.BELEGDATUM = tag + "." + monat + "." + jahr;
                                    buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("interne Beleg-Nr.", out spalte))
                                    buchung.BELEGNR = felder[spalte].Replace("\"", "");
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("OP-Beleg-Nr.", out spalte))
                                    buchung.BELEGNR2 = felder[spalte].Replace("\"", "");
                                // Semicolons are removed from the posting text. The semicolon is
                                // the same character the input rows are split on.
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out spalte))
                                    buchung.BUCHUNGSTEXT = felder[spalte].Replace("\"", "").Replace(";", "");
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("S/H", out spalte))
                                    buchung.BetragVorzeichen = felder[spalte].Replace("\"", "");
                                // "H" (any case) turns a positive balance negative. A minus sign
                                // in the value reverses the result again. "H" with "100" gives
                                // -100, "H" with "-100" gives 100, "S" with "100" gives 100, and
                                // "S" with "-100" gives -100.
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Saldo", out spalte))
                                {
                                    string betragOhneMinus = felder[spalte].Replace("\"", string.Empty).Replace("-", string.Empty);
                                    string betragText = felder[spalte].Replace("\"", string.Empty);
                                    bool negativ = false;
                                    if (betragText.Contains("-"))
                                        negativ = true;

                                    if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                                    {
                                        buchung.BETRAG = Convert.ToDouble(betragOhneMinus) * -1.0;
                                        if (negativ)
                                            buchung.BETRAG = Convert.ToDouble(betragOhneMinus);
                                    }
                                    else
                                    {
                                        buchung.BETRAG = Convert.ToDouble(betragOhneMinus);
                                        if (negativ)
                                            buchung.BETRAG = Convert.ToDouble(betragOhneMinus) * -1.0;
                                    }
                                }

                                // Zero amounts are dropped without a notice. This also applies
                                // when no "Saldo" column exists.
                                if (buchung.BETRAG != 0.0)
                                {
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegart", out spalte))
                                        belegart = felder[spalte].Replace("\"", "");
                                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonten-Bezeichnung", out spalte))
                                        Sammelkonten_Bezeichnung = felder[spalte].Replace("\"", "");
                                    // Document type "sv" (any case) gets booking key "7", and its
                                    // amount is copied to BetragSaldovortrag.
                                    if (belegart.ToLower().Equals("sv"))
                                    {
                                        buchung.BUCHUNGSSL = "7";
                                        buchung.BetragSaldovortrag = buchung.BETRAG;
                                        // When the collective-account designation names customer
                                        // receivables or debtor opening balances, the amount is
                                        // negated. The converted offset account becomes the
                                        // posting account, and the debtor opening-balance account
                                        // becomes the offset. For example, 100 on account 12345
                                        // with offset X becomes -100 on converted X against
                                        // Neu_Skr_Sv_Deb.
                                        if ((Sammelkonten_Bezeichnung.ToLower().Contains("kundenforderungen") || Sammelkonten_Bezeichnung.ToLower().Contains("forderungen aus lief") || Sammelkonten_Bezeichnung.ToLower().Contains("saldovorträge debitoren")) || Sammelkonten_Bezeichnung.ToLower().Contains("saldovortrag debitoren"))
                                        {
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                        }
                                        else if (Sammelkonten_Bezeichnung.ToLower().Contains("verbindlichkeiten aus") || Sammelkonten_Bezeichnung.ToLower().Contains("verbindlichkeiten vertr") || Sammelkonten_Bezeichnung.ToLower().Contains("devisenkursgewinn") || Sammelkonten_Bezeichnung.ToLower().Contains("devisenkursverlust") || Sammelkonten_Bezeichnung.ToLower().Contains("saldovorträge kreditoren") || Sammelkonten_Bezeichnung.ToLower().Contains("saldovortrag kreditoren") || Sammelkonten_Bezeichnung.ToLower().Contains("verbindlichkeiten inland"))
                                        {
                                            // Creditor designations (liabilities, exchange-rate
                                            // gains or losses, creditor opening balances) are
                                            // handled the same way, against Neu_Skr_Sv_Kred.
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                        }
                                        else
                                        {
                                            // Other designations keep the posting account and take
                                            // the general-ledger opening-balance account as
                                            // offset.
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                        }
                                    }
                                    else if (buchung.BU_FREIESFELD1 == "190000" || buchung.BU_FREIESFELD1 == "190080" || buchung.BU_FREIESFELD1 == "190090")
                                    {
                                        // Without document type "sv", the raw offset accounts
                                        // 190000, 190080 and 190090 are also treated as
                                        // opening-balance postings. 190080 goes to the debtor
                                        // account and 190090 to the creditor account, each with
                                        // the amount negated and the account swapped, while 190000
                                        // goes to the general-ledger account. These cases set no
                                        // booking key.
                                        if (buchung.BU_FREIESFELD1 == "190080")
                                        {
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                        }
                                        else if (buchung.BU_FREIESFELD1 == "190090")
                                        {
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                        }
                                        else
                                        {
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                        }
                                    }
                                    else if (buchung.BU_FREIESFELD1 == "180000" || buchung.BU_FREIESFELD1 == "180010" || buchung.BU_FREIESFELD1 == "180020")
                                    {
                                        // The raw offset accounts 180000, 180010 and 180020 follow
                                        // the same pattern: 180010 for debtors, 180020 for
                                        // creditors and 180000 for the general ledger.
                                        if (buchung.BU_FREIESFELD1 == "180010")
                                        {
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                                        }
                                        else if (buchung.BU_FREIESFELD1 == "180020")
                                        {
                                            buchung.BETRAG = buchung.BETRAG * -1.0;
                                            buchung.BetragSaldovortrag = buchung.BETRAG;
                                            buchung.KONTO = buchung.BU_FREIESFELD2;
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                                        }
                                        else
                                        {
                                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                        }
                                    }
                                    else
                                    {
                                        // Every other line is booked against the transfer account
                                        // with booking key "4".
                                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        buchung.BUCHUNGSSL = "4";
                                    }

                                    // A posting whose account equals its offset account is
                                    // dropped. For example, a line already on the transfer account
                                    // adds nothing.
                                    if (buchung.KONTO != buchung.GEGENKONTO)
                                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                            else
                            {
                                // Rows whose account Ermitteln_Konto rejected are kept only in the
                                // shared notice list.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            }
                        }
                    }
                    
                }
                catch (Exception ex)
                {
                    // Same handling as in Kontenstamm. An "OK" answer skips the failing row, and
                    // any other answer ends reading. Postings added up to that point stay in
                    // ListeBuchung.
                    if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
                        continue;
                    return;
                }
            }
            // Empties the list of parsed rows once every row has been handled.
            zeilen.Clear();
        }
    }
}
