/*
 * Converts one third-party accounting export, a folder of semicolon-separated CSV files described
 * by an index.xml manifest, into the import lists of ThirdPartyProvidersImport. CanConvert
 * recognises such a folder by four file names, and MandantenstammAusWirtschaftsjahr builds client
 * records with fiscal-year dates from the Media entries of index.xml, then adjusts SKR and
 * LaengeSachkonten from susa_0.csv. DatenEinlesen locates the files and runs the steps in a fixed
 * order: DatenfelderErmitteln fills the column maps dictKonten and dictBuchungen,
 * Verdichtungskonten fills dictVerdichtung and the skip list of the Kontenrahmen, Konten uses both
 * for accounts and balances, and Buchungen parses journal lines that Einzelbuchungen merges per
 * booking. The fixed-asset steps come last, and each reads the asset master lines again. Most row
 * errors either skip the row or end the current step, the choice coming from a message box or from
 * ErrorResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using System.IO;
using SearchOption = System.IO.SearchOption;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one export format, used through IThirdPartyProvider. The properties from
    /// CbxAufbereitung to PraefixStandard return constants and depend on no data. Besides encoding,
    /// the three dictionaries below are the only instance state. They are filled during
    /// DatenEinlesen and read by later steps of the same call, and their entries stay for later
    /// calls on the same instance.
    /// </summary>
    class Eurodata2 : IThirdPartyProvider
    {
        /// <summary>
        /// Maps a personal account number from the journal, without leading zeros, to the ledger
        /// account found with the same amount and side in the same journal group.
        /// Verdichtungskonten adds an entry only for a key not yet present, so the first mapping
        /// found wins. Konten reads it as VERDICHTKONTO for debtors and creditors.
        /// </summary>
        private Dictionary<string, string> dictVerdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Column name to column index for susa_0.csv, taken from the order of the named columns
        /// under VariableLength in index.xml. Konten reads every field through it except the two
        /// fixed columns 7 and 8 passed to SaldoLetzterMonat.
        /// </summary>
        private Dictionary<string, int> dictKonten = new Dictionary<string, int>();
        /// <summary>
        /// Column name to column index for journal2_0.csv, built the same way. Buchungen uses it
        /// for every field; Verdichtungskonten does not and reads fixed column positions instead.
        /// </summary>
        private Dictionary<string, int> dictBuchungen = new Dictionary<string, int>();

        public int CbxAufbereitung
        {
            get
            {
                return 0;
            }
            
        }
        public bool CbxDokumentenablageVisible
        {
            get
            {
                return true;
            }
        }
        public bool ChkAnlagEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkAnlagChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkBuchungenEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkBuchungenChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkDebitorenEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkDebitorenChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkFinanzbuchhaltungEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkFinanzbuchhaltungChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkKreditorenEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkKreditorenChecked
        {
            get
            {
                return true;
            }


        }
        /// <summary>
        /// The Lohnbuchhaltung and OpListen flags are the only options reported as neither enabled
        /// nor checked.
        /// </summary>
        public bool ChkLohnbuchhaltungEnabled
        {
            get
            {
                return false;
            }


        }
        public bool ChkLohnbuchhaltungChecked
        {
            get
            {
                return false;
            }


        }

        /// <summary>
        /// The Mandant flag is the one case reported as checked while not enabled.
        /// </summary>
        public bool ChkMandantEnabled
        {
            get
            {
                return false;
            }


        }
        public bool ChkMandantChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkOpListenEnabled
        {
            get
            {
                return false;
            }


        }
        public bool ChkOpListenChecked
        {
            get
            {
                return false;
            }


        }
        public bool ChkSachkontenEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkSachkontenChecked
        {
            get
            {
                return true;
            }


        }
        public bool ChkSaldenListenEnabled
        {
            get
            {
                return true;
            }


        }
        public bool ChkSaldenListenChecked
        {
            get
            {
                return true;
            }


        }

        public bool LblEinstellungDokumenteVisible
        {
            get
            {
                return true;
            }


        }

        public bool SkipKontenStandard { get { return false; } }
        public bool PraefixStandard { get { return false; } }

        /// <summary>
        /// This class has no ToString override, so this returns the full type name,
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Eurodata2".
        /// MandantenstammAusWirtschaftsjahr keeps only the part after the last dot, "Eurodata2".
        /// </summary>
        public string NameDerKlasse
        {
            get { return this.ToString(); }
        }
        /// <summary>
        /// Returns true only when the given paths include all four export files. Only the file name
        /// of each path is checked, lowered with the current culture, so folders and any extra
        /// files do not matter; for example, "D:\x\Konto_0.CSV" counts as konto_0.csv. An empty
        /// sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            const string SongKontoname = @"konto_0.csv";
            const string SongJournalname = @"journal2_0.csv";
            const string SongSusaName = @"susa_0.csv";
            const string SongIndexName = @"index.xml";
            var InfoHasKonten = false;
            var InfoHasJournal = false;
            var InfoHasSusa = false;
            var InfoHasIndex = false;
            foreach (var item in FremdanbieterInfos)
            {
                var tempFileInfo = new FileInfo(item);
                if (tempFileInfo.Name.ToLower().Equals(SongJournalname)) InfoHasJournal = true;
                if (tempFileInfo.Name.ToLower().Equals(SongKontoname)) InfoHasKonten = true;
                if (tempFileInfo.Name.ToLower().Equals(SongSusaName)) InfoHasSusa = true;
                if (tempFileInfo.Name.ToLower().Equals(SongIndexName)) InfoHasIndex = true;
            }
            // The non-short-circuit & gives the same result as && here, because all four flags are
            // plain locals that are already computed.
            return InfoHasJournal & InfoHasKonten & InfoHasSusa & InfoHasIndex;

        }

        /// <summary>
        /// Windows code page 1252 is the default for every ReadAllLines and PrepareData call in
        /// this class. A caller may replace it through the setter before reading.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// The one provider name this class answers for; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            var ProviderNames = new List<string> { "Eurodata" };
            return ProviderNames;

        }

        /// <summary>
        /// Returns true when ProviderName equals an entry of EmbeddedProvider exactly. String == is
        /// a case-sensitive ordinal comparison, so "eurodata" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var IsSame = false;
            var WellKnownProviders = EmbeddedProvider();
            foreach (var item in WellKnownProviders)
            {
                if (item == ProviderName)
                {
                    IsSame = true;
                    break;
                }
            }
            return IsSame;
        }

        /// <summary>
        /// Returns client records for the export below PathZeitraum. When the check passes, every
        /// line of every stammdaten.csv yields one record per Media entry of each index.xml found
        /// below the record's folder, so a line with no such index.xml adds nothing. Afterwards SKR
        /// and LaengeSachkonten are adjusted from susa_0.csv. When the check fails, the result is
        /// either a single record with an empty Mandantennummer or an empty list, depending on
        /// analyse.ErrorResult.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt)
        {

            var analyse = new Analyse();
            var listeMandanten = new List<Mandantenstamm>();
            var mandant = new Mandantenstamm();
            // Only the exact, case-sensitive value "manuell" runs the manual check, which decides
            // mandant.Result. Any other value treats the folder as recognised.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }
            // Only a recognised folder is scanned for client data; the else branch at the end
            // handles a failed check.
            if (mandant.Result)
            {
                try
                {
                    // All stammdaten.csv files below PathZeitraum are read, in the order the file
                    // system returns them. An exception from the enumeration itself shows a
                    // message and moves on to the adjustment block below.
                    foreach (var item in Directory.EnumerateFiles(PathZeitraum, "stammdaten.csv", SearchOption.AllDirectories))
                    {
                        var fi = new FileInfo(item);
                        var namen = fi.Name.ToLower();
                        var path = fi.FullName;
                        var listeOriginalMandant = new List<string>();
                        // Any exception while reading this file shows a message and ends this
                        // file's loop, for example a line with too few columns. Records already
                        // added from earlier lines stay in the list, and the next stammdaten.csv
                        // is still read.
                        try
                        {
                            listeOriginalMandant = File.ReadAllLines(path, encoding).ToList();
                            // Every line, the first one included, is parsed as a client line.
                            // Column 16 is read, so each line needs at least 17
                            // semicolon-separated fields.
                            for (int i = 0; i <= listeOriginalMandant.Count - 1; i++)
                            {
                                var line = listeOriginalMandant[i];
                                // This is a plain Split, so a semicolon inside a quoted value also
                                // splits it. Quotes are removed from each field afterwards.
                                var tempRow = line.Split(';');
                                mandant = new Mandantenstamm();
                                mandant.Name1 = tempRow[0].Replace("\"", "");
                                mandant.Kurzbezeichnung = tempRow[0].Replace("\"", "");
                                mandant.Strasse = tempRow[1].Replace("\"", "");
                                // Column 2 is split on blanks. The first word becomes the postcode
                                // and all following words, joined by blanks, become the town. For
                                // example, "12345 Bad Neustadt" gives Ort = "Bad Neustadt". A value
                                // without a blank gives an empty town.
                                var strasseUndOrt = tempRow[2].Replace("\"", "").Split(' ');
                                mandant.Plz = strasseUndOrt[0];
                                mandant.Ort = string.Join(" ", strasseUndOrt.Skip(1));
                                // Column 4 holds two numbers separated by a blank. The first
                                // becomes Beraternummer and the second Mandantennummer; for
                                // example, "1234 567" gives 1234 and 567. A value without a blank
                                // makes lnp[1] throw, which ends this file's loop through the
                                // catch below.
                                var lnp = tempRow[4].Replace("\"", "").Split(' ');
                                mandant.Beraternummer = lnp[0];
                                mandant.Mandantennummer = lnp[1];
                                // A numeric Mandantennummer is rewritten through UInt64 to drop
                                // leading zeros, so "00567" becomes "567". A non-numeric one
                                // becomes empty. A negative number passes long.TryParse but makes
                                // Convert.ToUInt64 throw, which also lands in the catch below.
                                long outputLong;
                                bool isLong = long.TryParse(mandant.Mandantennummer, out outputLong);
                                if (!isLong)                                {
                                    mandant.Mandantennummer = string.Empty;
                                }
                                else                                {
                                    mandant.Mandantennummer = Convert.ToUInt64(mandant.Mandantennummer).ToString();
                                }
                                mandant.SKR = tempRow[6].Replace("\"", "");
                                // The code in column 6 is mapped: "13", "80" and "81" become "3",
                                // and "54" becomes "4". Any other value is kept as it stands. The
                                // adjustment block after the loop may overwrite SKR again from
                                // susa_0.csv.
                                switch (mandant.SKR)
                                {
                                    case "13":
                                        mandant.SKR = "3";
                                        break;
                                    case "54":
                                        mandant.SKR = "4";
                                        break;
                                    case "80":
                                        mandant.SKR = "3";
                                        break;
                                    case "81":
                                        mandant.SKR = "3";
                                        break;
                                    default:
                                        break;
                                }

                                mandant.SkrArt = "angeliefert";
                                mandant.SteuerNummer = tempRow[11].Replace("\"", "");
                                mandant.FinanzamtNummer = tempRow[12].Replace("\"", "");
                                // Column 13 is mapped: "1" gives "0", "2" gives "1", and anything
                                // else, an empty value included, gives "2".
                                var temp8 = tempRow[13].Replace("\"", "");
                                if (temp8 == "1")
                                {
                                    mandant.VersteuerungsArt = "0";
                                }
                                else if (temp8 == "2")
                                {
                                    mandant.VersteuerungsArt = "1";
                                }
                                else
                                {
                                    mandant.VersteuerungsArt = "2";
                                }
                                // In column 7, "0", "1" and "2" are kept and an empty value gives
                                // "2". Any other value leaves VersteuerungsZeitraum untouched.
                                var temp12 = tempRow[7].Replace("\"", "");
                                if (temp12 == "0")
                                {
                                    mandant.VersteuerungsZeitraum = "0";
                                }
                                else if (temp12 == "1")
                                {
                                    mandant.VersteuerungsZeitraum = "1";
                                }
                                else if (temp12 == "2")
                                {
                                    mandant.VersteuerungsZeitraum = "2";
                                }
                                else if (temp12 == "")
                                {
                                    mandant.VersteuerungsZeitraum = "2";
                                }
                                mandant.UstID = tempRow[16].Replace("\"", "");

                                mandant.PathOriginalFibu = fi.DirectoryName;
                                mandant.Provider = this.NameDerKlasse.Split('.').Last();
                                mandant.Result = true;
                                // Each index.xml in PathOriginalFibu or any subfolder is loaded,
                                // and each of its Media entries adds one record. A file that is
                                // not valid XML throws, which ends this stammdaten.csv through the
                                // catch below.
                                foreach (var file in Directory.EnumerateFiles(mandant.PathOriginalFibu, "index.xml", SearchOption.AllDirectories))
                                {
                                    fi = new FileInfo(file);
                                    var namenVerzeichnis = fi.Directory.Name;
                                    var listeMediaXml = new List<string>();
                                    XmlDocument doc = new XmlDocument();
                                    doc.Load(fi.FullName);
                                    // GetElementsByTagName finds Media elements at any depth below
                                    // the root, in document order.
                                    XmlNodeList mediat = doc.DocumentElement.GetElementsByTagName("Media");
                                    for (var j = 0; j < mediat.Count; j++)
                                    {
                                        // Removing every "/" turns each closing tag </Name> into
                                        // <Name>, so the split below cuts the inner XML at both
                                        // ends of each Name element. It also removes any "/" from
                                        // the texts themselves.
                                        listeMediaXml.Add(mediat[j].InnerXml.Replace("/", ""));
                                    }
                                    for (var j = 0; j < listeMediaXml.Count; j++)
                                    {
                                        const string Trennzeichen = "<Name>";
                                        // After that split, piece 1 is the text of the first Name
                                        // element and piece 3 the text of the second. For example,
                                        // "<Name>A<Name><Table><Name>B<Name>" splits into "", "A",
                                        // "<Table>", "B" and "". The prefix "Stammdaten " is then
                                        // removed from that text. Fewer than two Name elements
                                        // make the index throw.
                                        var tempRow2 = listeMediaXml[j].Split(new[] { Trennzeichen }, StringSplitOptions.None)[3].Replace("Stammdaten ", "");
                                        // The text is cut at every blank and every hyphen. Token 0
                                        // is not used, tokens 1 and 2 are the start month and
                                        // year, and tokens 3 and 4 are the end month and year. For
                                        // example, tokens x, "Jan", "2021", "Dez", "2021" give the
                                        // period 01.01.2021 to 31.12.2021. Neighbouring separators
                                        // produce empty tokens, which shift these positions.
                                        var monatJahr1 = tempRow2.Split(new[] { " ", "-" }, StringSplitOptions.None);

                                        var beginnTag = "01";
                                        var beginnMonat = MonateXml(monatJahr1[1].Replace(" ", ""));
                                        var beginnJahr = monatJahr1[2].Replace(" ", "");
                                        var endeJahr = monatJahr1[4].Replace(" ", "");
                                        var endeMonat = MonateXml(monatJahr1[3].Replace(" ", ""));
                                        // The last day comes from the calendar: end month "02"
                                        // gives 29 in 2024 and 28 in 2023. Convert.ToInt32 throws
                                        // when MonateXml did not map the month text and the text
                                        // is not a number.
                                        var endeTag = DateTime.DaysInMonth(Convert.ToInt32(endeJahr), Convert.ToInt32(endeMonat));

                                        // The copy is taken before the dates are set.
                                        // MandantKopieren carries over none of the fiscal-year
                                        // fields, so each copy gets exactly the dates written
                                        // below.
                                        mandant = MandantKopieren(mandant);
                                        mandant.WjBeginnTag = beginnTag.ToString();
                                        mandant.WjBeginnMonat = beginnMonat.ToString();
                                        mandant.WjBeginnJahr = beginnJahr.ToString();
                                        mandant.Jahr = mandant.WjBeginnJahr;
                                        mandant.WjEndeTag = endeTag.ToString();
                                        mandant.WjEndeMonat = endeMonat.ToString();
                                        mandant.WjEndeJahr = endeJahr.ToString();
                                        // Dates are built as day.month.year strings; for example,
                                        // "01", "01" and "2021" give "01.01.2021". Jahr repeats
                                        // the start year.
                                        mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                                        mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                        // Each Media entry gets its own copy of the client record,
                                        // so every entry in the list keeps the dates of its own
                                        // Media entry.
                                        listeMandanten.Add(mandant);
                                    }
                                }

                            }

                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }


                // This block adjusts every record in the list. Every failure in this block is
                // ignored without a message.
                try

                {
                    // The first susa_0.csv found below PathZeitraum is used for every record,
                    // whichever folder a record came from. If none is found, the records keep the
                    // values read from stammdaten.csv.
                    var MandantenTimestampSortiert = new List<string>();
                    var listeMandantenTimestamp = new List<string>();
                    string fileodSachkonten = string.Empty;
                    string skrKassenKonto = string.Empty;
                    MandantenTimestampSortiert = Directory.EnumerateFiles(PathZeitraum, "susa_0.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if ((MandantenTimestampSortiert.Count > 0))
                    {
                        listeMandantenTimestamp = File.ReadAllLines(MandantenTimestampSortiert[0], encoding).ToList();
                        for (var i4 = 0; i4 < listeMandantenTimestamp.Count; i4++)
                        {
                            // The first line whose column 1, unquoted and lowered, starts with
                            // "kasse" supplies the number in its column 0. Quotes and every
                            // capital "S" are removed, and leading zeros are dropped through
                            // Int64, so "S0001000" gives "1000". A non-numeric result throws and
                            // ends the whole block silently.
                            if (listeMandantenTimestamp[i4].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                skrKassenKonto = listeMandantenTimestamp[i4].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                skrKassenKonto = Convert.ToString(Convert.ToInt64(skrKassenKonto));
                                break;
                            }
                        }
                        // The same search for a name starting with "geldtransit" fills
                        // fileodSachkonten. When no line matches, it stays empty.
                        for (var i5 = 0; i5 < listeMandantenTimestamp.Count; i5++)
                        {
                            if (listeMandantenTimestamp[i5].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                fileodSachkonten = listeMandantenTimestamp[i5].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                fileodSachkonten = Convert.ToString(Convert.ToInt64(fileodSachkonten));
                                break;
                            }
                        }
                        // The same rules below run for each record in the list, using the two
                        // numbers found above.
                        foreach (var eintrag in listeMandanten)
                        {
                            mandant = eintrag;
                        // SKR rules, in priority order: if the "kasse" number contains "1000" it
                        // gives "3", else if it contains "1600" it gives "4". Otherwise the
                        // transit number decides: "1360" gives "3" and "1460" gives "4". If none
                        // matches, SKR stays as mapped from stammdaten.csv. Contains is used, so
                        // "10000" also matches "1000".
                        if ((skrKassenKonto.Contains("1000")))
                        {
                            mandant.SKR = "3";
                        }
                        else if ((skrKassenKonto.Contains("1600")))
                        {
                            mandant.SKR = "4";
                        }
                        else if ((fileodSachkonten.Contains("1360")))
                        {
                            mandant.SKR = "3";
                        }
                        else if ((fileodSachkonten.Contains("1460")))
                        {
                            mandant.SKR = "4";
                        }
                        // LaengeSachkonten is the digit count of the "kasse" number when it has 4
                        // to 10 digits. Only if that fails is the digit count of the transit
                        // number used, when it has 5 to 10 digits. For example, "1000" gives "4",
                        // and with no "kasse" line, transit "13600" gives "5". Other lengths leave
                        // the value unchanged.
                        if ((skrKassenKonto.Length == 4))
                        {
                            mandant.LaengeSachkonten = "4";
                        }
                        else if ((skrKassenKonto.Length == 5))
                        {
                            mandant.LaengeSachkonten = "5";
                        }
                        else if ((skrKassenKonto.Length == 6))
                        {
                            mandant.LaengeSachkonten = "6";
                        }
                        else if ((skrKassenKonto.Length == 7))
                        {
                            mandant.LaengeSachkonten = "7";
                        }
                        else if ((skrKassenKonto.Length == 8))
                        {
                            mandant.LaengeSachkonten = "8";
                        }
                        else if ((skrKassenKonto.Length == 9))
                        {
                            mandant.LaengeSachkonten = "9";
                        }
                        else if ((skrKassenKonto.Length == 10))
                        {
                            mandant.LaengeSachkonten = "10";
                        }
                        else if ((fileodSachkonten.Length == 5))
                        {
                            mandant.LaengeSachkonten = "5";
                        }
                        else if ((fileodSachkonten.Length == 6))
                        {
                            mandant.LaengeSachkonten = "6";
                        }
                        else if ((fileodSachkonten.Length == 7))
                        {
                            mandant.LaengeSachkonten = "7";
                        }
                        else if ((fileodSachkonten.Length == 8))
                        {
                            mandant.LaengeSachkonten = "8";
                        }
                        else if ((fileodSachkonten.Length == 9))
                        {
                            mandant.LaengeSachkonten = "9";
                        }
                        else if ((fileodSachkonten.Length == 10))
                        {
                            mandant.LaengeSachkonten = "10";
                        }
                        }
                    }
                    MandantenTimestampSortiert.Clear();
                    listeMandantenTimestamp.Clear();
                }
                catch (Exception)
                {

                }
            }
            else
            {
                // Reached when the manual check left Result false. The record from that check is
                // returned with an empty Mandantennummer only when ErrorResult yields "OK";
                // otherwise the list is returned empty.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = string.Empty;
                    listeMandanten.Add(mandant);
                    return listeMandanten;
                }
            }
            return listeMandanten;
        }
        /// <summary>
        /// Returns a new client record holding the master values of the given one.
        /// </summary>
        private static Mandantenstamm MandantKopieren(Mandantenstamm quelle)
        {
            // The fiscal-year fields, Jahr and LaengeSachkonten are not in this list, so the copy
            // does not carry them over.
            return new Mandantenstamm
            {
                Name1 = quelle.Name1,
                Kurzbezeichnung = quelle.Kurzbezeichnung,
                Strasse = quelle.Strasse,
                Plz = quelle.Plz,
                Ort = quelle.Ort,
                Beraternummer = quelle.Beraternummer,
                Mandantennummer = quelle.Mandantennummer,
                SKR = quelle.SKR,
                SkrArt = quelle.SkrArt,
                SteuerNummer = quelle.SteuerNummer,
                FinanzamtNummer = quelle.FinanzamtNummer,
                VersteuerungsArt = quelle.VersteuerungsArt,
                VersteuerungsZeitraum = quelle.VersteuerungsZeitraum,
                UstID = quelle.UstID,
                PathOriginalFibu = quelle.PathOriginalFibu,
                Provider = quelle.Provider,
                Result = quelle.Result
            };
        }
        /// <summary>
        /// Maps three-letter month abbreviations, compared lowercased, to two-digit numbers, from
        /// "jan" to "01" through "dez" to "12"; May, October and December are matched as "mai",
        /// "okt" and "dez". Any other value is returned unchanged. So "03" passes through and still
        /// parses as a number, while "Mär" stays text and makes the later Convert.ToInt32 throw.
        /// </summary>
        private string MonateXml(string MonateXml)
        {
            var Monat = MonateXml;
            if (MonateXml.ToLower() == "jan")
            {
                Monat = "01";
            }
            else if (MonateXml.ToLower() == "feb")
            {
                Monat = "02";
            }
            else if (MonateXml.ToLower() == "mar")
            {
                Monat = "03";
            }
            else if (MonateXml.ToLower() == "apr")
            {
                Monat = "04";
            }
            else if (MonateXml.ToLower() == "mai")
            {
                Monat = "05";
            }
            else if (MonateXml.ToLower() == "jun")
            {
                Monat = "06";
            }
            else if (MonateXml.ToLower() == "jul")
            {
                Monat = "07";
            }
            else if (MonateXml.ToLower() == "aug")
            {
                Monat = "08";
            }
            else if (MonateXml.ToLower() == "sep")
            {
                Monat = "09";
            }
            else if (MonateXml.ToLower() == "okt")
            {
                Monat = "10";
            }
            else if (MonateXml.ToLower() == "nov")
            {
                Monat = "11";
            }
            else if (MonateXml.ToLower() == "dez")
            {
                Monat = "12";
            }
            return Monat;
        }
        /// <summary>
        /// Reads the export below faktoren.PathImport into thirdPartyProvidersImport. Two scans
        /// over all CSV files find the input files and the receipt-name list. Then column maps,
        /// collective accounts, accounts and balances, bookings and the fixed-asset steps run in
        /// that order. A path is only kept when its option in faktoren is set, and the account and
        /// booking steps are skipped when their path stayed empty.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen)
        {

            var listeOriginal = new List<string>();
            var listeOriginalBelege = new List<string>();
            var pathFileSusa = string.Empty;
            var pathFileBuchungen = string.Empty;
            var pathFileBuchungenVerdichten = string.Empty;
            var pathFileAnlagenInventarStamm = string.Empty;
            var pathFileAnlagenEntwicklung = string.Empty;
            var pathFileAnlagenBewegung = string.Empty;
            var listeVerdichtung = new List<string>();
            // Files are matched by their lowered name. The else-if chain tests the exact names
            // first, then the asset names by substring, so "Inventarmerkmale_2021.csv" counts as a
            // master file. When several files match, the last one found wins for each path. The
            // journal is the exception: its lines are appended for every journal2_0.csv found.
            foreach (var item in Directory.EnumerateFiles(faktoren.PathImport, "*.csv", SearchOption.AllDirectories))
            {
                var fi = new FileInfo(item);
                var namen = fi.Name.ToLower();
                if (namen.Equals("susa_0.csv"))
                {
                    if ((faktoren.ChkSachkonten || faktoren.ChkSaldenlisten))
                    {
                        pathFileSusa = fi.FullName;
                    }
                }
                else if (namen.Equals("journal2_0.csv"))
                {
                    // Both journal paths point to the same file. Its lines are kept in
                    // listeVerdichtung, which feeds both Verdichtungskonten and Buchungen.
                    if (faktoren.ChkBuchungen)
                    {
                        pathFileBuchungenVerdichten = fi.FullName;
                        pathFileBuchungen = fi.FullName;
                        try
                        {
                            // A read failure shows a message, but the paths stay set. The later
                            // steps then still run on whatever lines were read from other journal
                            // files.
                            listeVerdichtung.AddRange(File.ReadAllLines(pathFileBuchungenVerdichten, encoding).ToList());
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Import Buchungen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else if ((namen.Contains("inventarmerkmale")))
                {
                    if (faktoren.ChkAnlag)
                    {
                        pathFileAnlagenInventarStamm = fi.FullName;
                    }
                }
                else if ((namen.Contains("inventarentwicklung")))
                {
                    if (faktoren.ChkAnlag)
                    {
                        pathFileAnlagenEntwicklung = fi.FullName;
                    }
                }
                else if ((namen.Contains("inventarbewegung")))
                {
                    if (faktoren.ChkAnlag)
                    {
                        pathFileAnlagenBewegung = fi.FullName;
                    }
                }
            }


            // In the second scan, the first CSV whose lowered name contains Beraternummer + "_" +
            // MandantNummerAlt, for example "1234_567", is taken as the receipt-name list. After a
            // successful read the scan stops; a failed read shows a message, and the following
            // files are tried.
            var sourcepath = faktoren.PathImport;
            foreach (var item in Directory.EnumerateFiles(sourcepath, "*.csv", SearchOption.AllDirectories))
            {
                try
                {
                    var fi = new FileInfo(item);
                    if (fi.Name.ToLower().Contains(faktoren.Beraternummer + "_" + faktoren.MandantNummerAlt))
                    {
                        var file2 = fi.FullName;
                        try
                        {
                            listeOriginalBelege = File.ReadAllLines(file2, encoding).ToList();
                            // All PDF and TIF files anywhere below the import folder are
                            // collected. Union drops any path found twice.
                            thirdPartyProvidersImport.listeOriginalBelege = (Directory.EnumerateFiles(sourcepath, "*.pdf", SearchOption.AllDirectories).Union(Directory.EnumerateFiles(sourcepath, "*.tif", SearchOption.AllDirectories))).ToList();
                            break;
                        }
                        catch (Exception)
                        {
                            MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Import Belege Klarnamen", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

            }
            // Belegstatistik runs even when no receipt-name list was found.
            thirdPartyProvidersImport.Belegstatistik(faktoren);
            // This must run before Konten and Buchungen. Both look up every column through
            // dictKonten and dictBuchungen and skip every row when KONTO_NR has no entry.
            DatenfelderErmitteln(faktoren);
            // This runs before Konten because Konten reads dictVerdichtung. It also clears and
            // refills kontenrahmen.dictSkipkonten before Buchungen runs.
            if (!string.IsNullOrEmpty(pathFileBuchungenVerdichten))
            {
                Verdichtungskonten(listeVerdichtung, faktoren, kontenrahmen);
            }
            // Konten runs only when a susa_0.csv path was kept, which needs ChkSachkonten or
            // ChkSaldenlisten.
            if ((!string.IsNullOrEmpty(pathFileSusa)))
            {
                Konten(pathFileSusa, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }
            // Buchungen receives the journal lines already read, not the path. It also gets the
            // receipt-name lines, which it uses for BELEGLINK.
            if ((!string.IsNullOrEmpty(pathFileBuchungen)))
            {
                Buchungen(listeVerdichtung, listeOriginalBelege, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }
            // Each fixed-asset file that was found is read when the option is on. Each of the five steps
            // then walks the master file again, line by line, and adds its own kind of records to
            // the import lists.
            if (faktoren.ChkAnlag)
            {
                var listeOriginalAnlagenInventarStamm = new List<string>();
                var listeOriginalAnlagenEntwicklung = new List<string>();
                var listeOriginalAnlagenBewegung = new List<string>();


                // The asset files are read only here, and a read failure is not caught in this
                // method, so it leaves the method. An asset file that was not found gives an empty
                // list, and the steps then find nothing to match.
                if (!string.IsNullOrEmpty(pathFileAnlagenInventarStamm)) listeOriginalAnlagenInventarStamm = File.ReadAllLines(pathFileAnlagenInventarStamm, encoding).ToList();
                if (!string.IsNullOrEmpty(pathFileAnlagenEntwicklung)) listeOriginalAnlagenEntwicklung = File.ReadAllLines(pathFileAnlagenEntwicklung, encoding).ToList();
                if (!string.IsNullOrEmpty(pathFileAnlagenBewegung)) listeOriginalAnlagenBewegung = File.ReadAllLines(pathFileAnlagenBewegung, encoding).ToList();
                AnlagenbuchhaltungStamm(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungZugang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAbgang(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, listeOriginalAnlagenBewegung, faktoren, kontenrahmen, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(listeOriginalAnlagenInventarStamm, listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen, thirdPartyProvidersImport);
            }
        }


        /// <summary>
        /// For each journal group, finds a personal account and the ledger account it is booked
        /// against. Lines are grouped by column 15. In each group, the personal line is the first
        /// line whose raw account in column 5 has more characters than AltLaengeSachkonten. The
        /// ledger account comes from the first other line with the same amount (column 6) and side
        /// (column 8). For example, "0010001" 119 S and "1400" 119 S with AltLaengeSachkonten 4
        /// give the pair 10001 and 1400.
        /// </summary>
        private void Verdichtungskonten(List<string> listeBuchungenVerdichtung, Faktoren faktoren, Kontenrahmen kontenrahmen)
        {
            // The skip list is rebuilt from scratch on each call, while dictVerdichtung keeps its
            // earlier entries.
            kontenrahmen.dictSkipkonten.Clear();
            // The grouping is deferred and runs in the foreach below. A line with fewer than 16
            // fields throws there, outside any catch of this method.
            var verdichtungPart1 =
                                    from b in listeBuchungenVerdichtung
                                    group b by b.Split(';').ElementAt(15).Replace("\"", "") into g
                                    select g;
            // Each group is handled on its own, so the personal line and the ledger line must
            // share the same column 15 value.
            foreach (var paket in verdichtungPart1)
            {
                var listeVerdichtung = new List<string>();
                foreach (var item2 in paket)
                {
                    var psz = item2.ToString();
                    listeVerdichtung.Add(psz);
                }
                var skrKontonummerVerdichtung = "0";
                var skrKontonummerEndung = string.Empty;
                var typVerdichtung = 0.00;
                var typSollHaben = string.Empty;
                // The length test counts the raw text with leading zeros included, so "0010001"
                // has 7 characters. A line whose account, amount or side cannot be converted is
                // passed over by the empty catch.
                for (int i2 = 0; i2 < listeVerdichtung.Count; i2++)
                {
                    var kontoTemp = listeVerdichtung[i2].Split(';').ElementAt(5).Replace("\"", "");
                    try
                    {
                        if (Convert.ToInt64(kontoTemp.Length) > faktoren.AltLaengeSachkonten)
                        {
                            // Convert.ToUInt64 drops leading zeros here, so the key matches the
                            // TrimStart lookup in Konten.
                            skrKontonummerVerdichtung = Convert.ToUInt64(kontoTemp).ToString();
                            typVerdichtung = Convert.ToDouble(listeVerdichtung[i2].Split(';').ElementAt(6).Replace("\"", ""));
                            typSollHaben = listeVerdichtung[i2].Split(';').ElementAt(8).Replace("\"", "");
                            break;
                        }
                    }
                    catch (Exception ex)
                    {

                    }
                }
                // A group without a personal line keeps "0" and is skipped.
                if (skrKontonummerVerdichtung != "0")
                {
                    for (int i2 = 0; i2 < listeVerdichtung.Count; i2++)
                    {
                        var kontoTemp = listeVerdichtung[i2].Split(';').ElementAt(5).Replace("\"", "");
                        try
                        {
                            var typTemp = Convert.ToDouble(listeVerdichtung[i2].Split(';').ElementAt(6).Replace("\"", ""));
                            var typSollHabenTemp = listeVerdichtung[i2].Split(';').ElementAt(8).Replace("\"", "");
                            // The ledger line must differ from the personal account and match its
                            // amount and side exactly, with plain double equality. It must also be
                            // non-empty and equal neither NeuSkrSvDeb nor NeuSkrSvKred. An empty
                            // account throws in the first ToUInt64, before the empty test is
                            // reached, and the catch passes over it.
                            if (Convert.ToUInt64(kontoTemp) != Convert.ToUInt64(skrKontonummerVerdichtung) && typVerdichtung == typTemp && !string.IsNullOrEmpty(kontoTemp) && Convert.ToInt64(kontoTemp) != faktoren.NeuSkrSvDeb && Convert.ToInt64(kontoTemp) != faktoren.NeuSkrSvKred && typSollHaben == typSollHabenTemp)
                            {
                                skrKontonummerEndung = Convert.ToUInt64(kontoTemp).ToString();
                                break;
                            }
                        }
                        catch (Exception ex)
                        {

                        }
                    }
                }
                if ((Convert.ToInt64(skrKontonummerVerdichtung) > 0) && (!string.IsNullOrEmpty(skrKontonummerEndung)))
                {
                    // A key already present keeps its first ledger account, even when a later
                    // group pairs the same personal account differently. The ledger account is
                    // also entered in dictSkipkonten with the value 0.
                    if (!(dictVerdichtung.ContainsKey(skrKontonummerVerdichtung)))
                    {
                        dictVerdichtung.Add(skrKontonummerVerdichtung, skrKontonummerEndung);
                    }
                    if (!kontenrahmen.dictSkipkonten.ContainsKey(skrKontonummerEndung))
                    {
                        kontenrahmen.dictSkipkonten.Add(skrKontonummerEndung, 0);
                    }
                }
            }
        }
        /// <summary>
        /// Fills dictKonten and dictBuchungen from index.xml. The manifest is looked up two folders
        /// above the first journal2_0.csv found: for "X\Daten\journal2_0.csv" it must be
        /// "X\index.xml". Without any journal file nothing happens, and both maps stay as they are.
        /// </summary>
        private void DatenfelderErmitteln(Faktoren faktoren)
        {
            const string filenameManifest = @"index.xml";
            var FileodJournal = new List<string>();
            FileodJournal = Directory.EnumerateFiles(faktoren.PathImport, "journal2_0.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if ((FileodJournal.Count > 0))
            {
                // This DirectoryInfo is built from the file path itself. Its first Parent is the
                // journal's folder, and the second Parent is that folder's parent.
                var di = new DirectoryInfo(FileodJournal.First());
                di = di.Parent;
                di = di.Parent;
                if ((System.IO.File.Exists(Path.Combine(di.FullName, filenameManifest))))
                {
                    var doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(di.FullName, filenameManifest));
                        XmlNode temp;
                        // Every Table element anywhere below any Media element is examined. A
                        // table whose URL mentions neither file is ignored.
                        foreach (XmlNode item in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without a URL child makes SelectSingleNode return null, so
                            // reading InnerText throws. The outer catch then shows the abort
                            // message, and no further tables are read.
                            if (((item.SelectSingleNode("URL").InnerText == null ? "" : item.SelectSingleNode("URL").InnerText).ToLower().Contains("susa_0.csv")))
                            {
                                // Each child of VariableLength that has a Name child gets the next
                                // index in document order; for example, KONTO_NR, KONTO_BEZ and
                                // EB_WERT get 0, 1 and 2. A child without Name is skipped and uses
                                // no index, and a repeated name keeps its first index without
                                // advancing the counter. A missing VariableLength throws in the
                                // foreach, and the loop moves on to the next table.
                                temp = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode tempXmlNode in temp.ChildNodes)
                                    {
                                        var tempDatenfeld = new Datenfeld();
                                        try
                                        {
                                            tempDatenfeld.Feld = tempXmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!(dictKonten.ContainsKey(tempDatenfeld.Feld)))
                                        {
                                            dictKonten.Add(tempDatenfeld.Feld, i);
                                            i += 1;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // The journal table is mapped the same way into dictBuchungen. A
                            // failure here, however, only shows a message, and the loop goes on
                            // with the next table.
                            if (((item.SelectSingleNode("URL").InnerText == null ? "" : item.SelectSingleNode("URL").InnerText).ToLower().Contains("journal2_0.csv")))
                            {
                                temp = item.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode tempXmlNode in temp.ChildNodes)
                                    {
                                        var tempDatenfeld = new Datenfeld();
                                        try
                                        {
                                            tempDatenfeld.Feld = tempXmlNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!(dictBuchungen.ContainsKey(tempDatenfeld.Feld)))
                                        {
                                            dictBuchungen.Add(tempDatenfeld.Feld, i);
                                            i += 1;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failure may leave dictBuchungen partly filled. Journal
                                    // lines are then only used if KONTO_NR made it in.
                                    MessageBox.Show("Die Feldbeschreibung des Journals in der index.xml konnte nicht gelesen werden. Buchungen können nicht übernommen werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Shown when index.xml cannot be loaded or a table has no URL. The maps
                        // keep whatever was read so far, and DatenEinlesen continues.
                        MessageBox.Show(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Keine oder fehlerhafte " + filenameManifest + " vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Without index.xml the maps stay empty on a new instance, so Konten and
                    // Buchungen skip all rows.
                    MessageBox.Show("Keine " + filenameManifest + " gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                FileodJournal.Clear();
            }

        }



        /// <summary>
        /// Turns each row of susa_0.csv into a ledger, debtor or creditor account plus a balance
        /// record. The account number is converted through kontenrahmen and sorted into a kind by
        /// its new number, and the account and its balance are added to the matching pair of lists.
        /// At the end, the master lists are passed through Distinct and all lists are sorted by
        /// number.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // PrepareData splits the file on semicolons using the class encoding. Each row is then
            // indexed by column position.
            var fileImport = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // Counts rows from 0 and is passed to ErrorResult to name the failing row.
            var temp_Zeilenanzahl = -1;
            foreach (var row in fileImport)
            {
                temp_Zeilenanzahl++;
                var tempSachkonto = new Sachkonto();
                var tempUnterkonto = new Unterkonto();
                var tempPersonenkonto = new Personenkonto();
                var tempSaldo = new Saldo();
                var temp = 0;
                try
                {
                    // Master records are dated at the fiscal-year start and the balance at the
                    // fiscal-year end. The balance's counter account is set to
                    // NeuSkrVerrechnungsKonto.
                    tempSachkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    tempSachkonto.MANDANT = faktoren.MandantNummerNeu;
                    tempPersonenkonto.BUCHUNGSDATUMTAG = faktoren.WjBeginn;
                    tempPersonenkonto.MANDANT = faktoren.MandantNummerNeu;
                    tempSaldo.MANDANT = faktoren.MandantNummerNeu;
                    tempSaldo.BUCHUNGSDATUMTAG = faktoren.WjEnde;
                    tempSaldo.Gegenkonto = faktoren.NeuSkrVerrechnungsKonto;
                    tempSaldo.BuKr = "0";
                    // A row is only used when the map has KONTO_NR; without it, every row is
                    // skipped.
                    if ((dictKonten.TryGetValue("KONTO_NR", out temp)))
                    {
                        tempSachkonto.AltKonto = row[temp].Replace("\"", "");
                        tempSachkonto.KONTO = kontenrahmen.KonverterKonto(tempSachkonto.AltKonto, faktoren.KrWechselAktiv);
                    }
                    else { continue; }
                    if ((dictKonten.TryGetValue("KONTO_BEZ", out temp)))
                    {
                        tempSachkonto.KURZBEZ = row[temp].Replace("\"", "");
                        tempSachkonto.BEZEICHNUNG = row[temp].Replace("\"", "");
                    }
                    // KonverterKonto can return "main.sub". The main part then stays the account,
                    // and a sub-account record carries the sub part and the name, while the
                    // account itself loses its names. For example, "1200.5" gives account 1200 and
                    // sub-account 5.
                    var ukTemp = tempSachkonto.KONTO.Split('.');
                    if ((ukTemp.Length > 1))
                    {
                        tempSachkonto.KONTO = ukTemp[0];
                        tempUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.MandantNummerNeu), faktoren.WjBeginn, ukTemp[1], tempSachkonto.BEZEICHNUNG, ukTemp[0]);
                        tempSachkonto.KURZBEZ = "";
                        tempSachkonto.BEZEICHNUNG = "";
                    }
                    // Convert.ToUInt64 throws for a non-numeric account, which sends the row to
                    // the catch below.
                    tempSachkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(tempSachkonto.KONTO), tempSachkonto.AltKonto, faktoren);
                    if ((dictKonten.TryGetValue("EB_WERT", out temp)))
                    {
                        // An unreadable opening value counts as 0 instead of failing the row.
                        try { tempSaldo.EbSaldo = Convert.ToDouble(row[temp].Replace("\"", "")); } catch (Exception ex) { tempSaldo.EbSaldo = 0; }
                    }
                    // With "P" the opening value is booked as credit and the balance turns
                    // negative: 500 gives EbHaben 500 and EbSaldo -500. Any other letter books it
                    // as debit. Without an AKTIV_PASSIV column, neither side is set.
                    if ((dictKonten.TryGetValue("AKTIV_PASSIV", out temp)))
                    {
                        tempSaldo.VorzeichenEB = row[temp].Replace("\"", "");
                        if ((tempSaldo.VorzeichenEB == "P"))
                        {
                            tempSaldo.EbHaben = tempSaldo.EbSaldo;
                            tempSaldo.EbSaldo = tempSaldo.EbSaldo * -1;
                        }
                        else
                        {
                            tempSaldo.EbSoll = tempSaldo.EbSaldo;
                        }
                    }
                    // The yearly debit and credit sums have no fallback, so an unreadable value
                    // fails the row.
                    if ((dictKonten.TryGetValue("JVZ_SOLL", out temp)))
                    {
                        tempSaldo.JvkzSoll = Convert.ToDouble(row[temp].Replace("\"", ""));
                    }
                    if ((dictKonten.TryGetValue("JVZ_HABEN", out temp)))
                    {
                        tempSaldo.JvkZHaben = Convert.ToDouble(row[temp].Replace("\"", ""));
                    }
                    // Columns 7 and 8 are read by fixed position, not through dictKonten, so every
                    // row needs at least nine fields.
                    tempSaldo.SaldoLetzterMonat(Convert.ToDouble(row[7].Replace("\"", "")), Convert.ToDouble(row[8].Replace("\"", "")), faktoren);
                    // Yearly movement and closing balance are rounded to cents. For example,
                    // EbSaldo -500, JVZ_SOLL 200 and JVZ_HABEN 50 give JahrBewegung 150 and
                    // EndSaldo -350.
                    tempSaldo.JahrBewegung = Math.Round(tempSaldo.JvkzSoll - tempSaldo.JvkZHaben, 2);
                    tempSaldo.EndSaldo = Math.Round((tempSaldo.EbSaldo + tempSaldo.JvkzSoll) - tempSaldo.JvkZHaben, 2);
                    // The kind comes from the converted number. Below NeuVonDebitoren it is a
                    // ledger account "S"; above NeuBisSachkonten and below NeuVonKreditoren it is
                    // a debtor "D"; everything else is a creditor "K". For example, with
                    // NeuVonDebitoren 10000, NeuBisSachkonten 9999 and NeuVonKreditoren 70000,
                    // 1200 is S, 10001 is D and 70001 is K.
                    if (Convert.ToUInt64(tempSachkonto.KONTO) < faktoren.NeuVonDebitoren)
                    {
                        tempSachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(tempSachkonto);
                        if (tempUnterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(tempUnterkonto);
                        }
                        tempSaldo.TypKonto = "S";
                        tempSaldo.AltKonto = tempSachkonto.AltKonto;
                        tempSaldo.KONTO = tempSachkonto.KONTO;
                        tempSaldo.BEZEICHNUNG = tempSachkonto.BEZEICHNUNG;
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(tempSaldo);
                    }
                    else if (Convert.ToUInt64(tempSachkonto.KONTO) > faktoren.NeuBisSachkonten && Convert.ToUInt64(tempSachkonto.KONTO) < faktoren.NeuVonKreditoren)
                    {
                        // A debtor gets its own master record built from the same number and name,
                        // with the name also in BEZEICHNUNG2. It also gets a collective account
                        // from dictVerdichtung when one was found.
                        tempPersonenkonto.TypKonto = "D";
                        if ((dictKonten.TryGetValue("KONTO_NR", out temp)))
                        {
                            tempPersonenkonto.AltKonto = row[temp].Replace("\"", "");
                            tempPersonenkonto.KONTO = kontenrahmen.KonverterKonto(tempSachkonto.AltKonto, faktoren.KrWechselAktiv);
                            tempPersonenkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(tempPersonenkonto.KONTO), tempPersonenkonto.AltKonto, faktoren);
                        }
                        else { continue; }
                        if ((dictKonten.TryGetValue("KONTO_BEZ", out temp)))
                        {
                            tempPersonenkonto.KURZBEZ = row[temp].Replace("\"", "");
                            tempPersonenkonto.BEZEICHNUNG = row[temp].Replace("\"", "");
                            tempPersonenkonto.BEZEICHNUNG2 = row[temp].Replace("\"", "");
                        }
                        var tempVerdichtung = string.Empty;
                        // dictVerdichtung keys are raw journal numbers without leading zeros, so
                        // the lookup uses the source number in the same form.
                        if (dictVerdichtung.ContainsKey(tempPersonenkonto.AltKonto.TrimStart('0'))) { tempVerdichtung = dictVerdichtung[tempPersonenkonto.AltKonto.TrimStart('0')]; }
                        tempPersonenkonto.VERDICHTKONTO = tempVerdichtung;
                        // The collective account is converted like any account number, even when
                        // it is empty. Only a non-empty result is expanded, and Convert.ToUInt64
                        // fails the row if that result is not numeric.
                        tempPersonenkonto.VERDICHTKONTO = kontenrahmen.KonverterKonto(tempPersonenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        if (!(string.IsNullOrEmpty(tempPersonenkonto.VERDICHTKONTO)))
                        {
                            tempPersonenkonto.VerdichtungskontoErweitern(Convert.ToUInt64(tempPersonenkonto.VERDICHTKONTO), faktoren);
                        }
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(tempPersonenkonto);
                        tempSaldo.TypKonto = "D";
                        tempSaldo.AltKonto = tempPersonenkonto.AltKonto;
                        tempSaldo.KONTO = tempPersonenkonto.KONTO;
                        tempSaldo.BEZEICHNUNG = tempPersonenkonto.BEZEICHNUNG;
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(tempSaldo);
                    }
                    else
                    {
                        // A creditor goes through the same steps as a debtor and ends up in the
                        // creditor lists.
                        tempPersonenkonto.TypKonto = "K";
                        if ((dictKonten.TryGetValue("KONTO_NR", out temp)))
                        {
                            tempPersonenkonto.AltKonto = row[temp].Replace("\"", "");
                            tempPersonenkonto.KONTO = kontenrahmen.KonverterKonto(tempSachkonto.AltKonto, faktoren.KrWechselAktiv);
                            tempPersonenkonto.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(tempPersonenkonto.KONTO), tempPersonenkonto.AltKonto, faktoren);
                        }
                        else { continue; }
                        if ((dictKonten.TryGetValue("KONTO_BEZ", out temp)))
                        {
                            tempPersonenkonto.KURZBEZ = row[temp].Replace("\"", "");
                            tempPersonenkonto.BEZEICHNUNG = row[temp].Replace("\"", "");
                            tempPersonenkonto.BEZEICHNUNG2 = row[temp].Replace("\"", "");
                        }
                        var tempVerdichtung = string.Empty;
                        if (dictVerdichtung.ContainsKey(tempPersonenkonto.AltKonto.TrimStart('0'))) { tempVerdichtung = dictVerdichtung[tempPersonenkonto.AltKonto.TrimStart('0')]; }
                        tempPersonenkonto.VERDICHTKONTO = tempVerdichtung;
                        tempPersonenkonto.VERDICHTKONTO = kontenrahmen.KonverterKonto(tempPersonenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        if (!(string.IsNullOrEmpty(tempPersonenkonto.VERDICHTKONTO)))
                        {
                            tempPersonenkonto.VerdichtungskontoErweitern(Convert.ToUInt64(tempPersonenkonto.VERDICHTKONTO), faktoren);
                        }
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(tempPersonenkonto);
                        tempSaldo.TypKonto = "K";
                        tempSaldo.AltKonto = tempPersonenkonto.AltKonto;
                        tempSaldo.KONTO = tempPersonenkonto.KONTO;
                        tempSaldo.BEZEICHNUNG = tempPersonenkonto.BEZEICHNUNG;
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(tempSaldo);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failing row. "OK" skips the row; anything else
                    // ends the method at once, so the lists are then left without the Distinct and
                    // the sorting below.
                    if (tempSachkonto.ErrorResult(ex, temp_Zeilenanzahl).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            fileImport.Clear();
            // Distinct compares records using the type's own equality. The sorts parse KONTO as
            // UInt64, so a non-numeric KONTO throws here, outside the row catch.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToUInt64(k.KONTO)).ToList();

        }


        /// <summary>
        /// Parses each journal line into a Buchung. Lines on skipped accounts or with a zero amount
        /// are dropped, and only lines whose fiscal month lies between PeriodeVon and PeriodeBis
        /// are kept. The kept lines are then handed to Einzelbuchungen.
        /// </summary>
        private void Buchungen(List<string> listeOriginalbuchungen, List<string> listeOriginalBelegeNamen, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listeBuchungen = new List<Buchung>();
            for (int i = 0; i < listeOriginalbuchungen.Count; i++)
            {
                var tempBuchung = new Buchung();
                var tempUnterkonto = new Unterkonto();
                StringReader testString;
                string[] parts;
                // Each line is parsed first with quote handling, so quoted fields may contain
                // semicolons. If that throws, for example on an unclosed quote, the line is parsed
                // again with quotes treated as plain text. A failure of the second attempt is not
                // caught in this method.
                try
                {
                    testString = new StringReader(listeOriginalbuchungen[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalbuchungen[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                // All column positions come from dictBuchungen. A column missing from index.xml
                // leaves its field unset; the exception is KONTO_NR, without which the line is
                // dropped.
                try
                {
                    tempBuchung.MANDANT = faktoren.MandantNummerNeu;
                    var temp = 0;
                    if ((dictBuchungen.TryGetValue("KONTO_NR", out temp)))
                    {
                        tempBuchung.AltKonto = parts[temp].Replace("\"", "");
                        // The raw account goes through SkipKontoCheckNeu first. A result that
                        // parses as 0 drops the line; only otherwise is the result converted to
                        // the new account frame.
                        tempBuchung.KONTO = kontenrahmen.SkipKontoCheckNeu(tempBuchung.AltKonto);
                        if (Convert.ToUInt64(tempBuchung.KONTO) < 1) { continue; }
                        tempBuchung.KONTO = kontenrahmen.KonverterKonto(tempBuchung.KONTO, faktoren.KrWechselAktiv);
                        // A dotted result "main.sub" is split into a sub-account. UKONTO_KONTO and
                        // KONTO then come from the Unterkonto filled by
                        // UnterkontoBuchungErmitteln.
                        var ukTemp = tempBuchung.KONTO.Split('.');
                        if ((ukTemp.Length > 1))
                        {
                            tempUnterkonto.UnterkontoBuchungErmitteln(ukTemp[0], ukTemp[1]);
                            tempBuchung.UKONTO_KONTO = tempUnterkonto.UKTO_KONTONR;
                            tempBuchung.KONTO = tempUnterkonto.KONTO;
                        }
                        tempBuchung.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(tempBuchung.KONTO), tempBuchung.AltKonto, faktoren);
                    }
                    else { continue; }
                    // The counter account passes the same skip check and dot split, and a skip
                    // result of 0 also drops the line.
                    if ((dictBuchungen.TryGetValue("GKTO_NR", out temp)))
                    {
                        tempBuchung.AltGegenkonto = parts[temp].Replace("\"", "");
                        tempBuchung.GEGENKONTO = kontenrahmen.SkipKontoCheckNeu(tempBuchung.AltGegenkonto);
                        if (Convert.ToUInt64(tempBuchung.GEGENKONTO) < 1) { continue; }
                        tempBuchung.GEGENKONTO = kontenrahmen.KonverterKonto(tempBuchung.AltGegenkonto, faktoren.KrWechselAktiv);
                        var ukTemp = tempBuchung.GEGENKONTO.Split('.');
                        if ((ukTemp.Length > 1))
                        {
                            tempUnterkonto.UnterkontoBuchungErmitteln(ukTemp[0], ukTemp[1]);
                            tempBuchung.UKONTO_GKONTO = tempUnterkonto.UKTO_KONTONR;
                            tempBuchung.GEGENKONTO = tempUnterkonto.KONTO;
                        }
                        tempBuchung.NEU_KontoNummernErweiternGegenKonto(Convert.ToUInt64(tempBuchung.GEGENKONTO), tempBuchung.AltGegenkonto, faktoren);
                    }
                    // A zero amount drops the line before any further field is read.
                    if ((dictBuchungen.TryGetValue("UMSATZ", out temp)))
                    {
                        tempBuchung.BETRAG = Convert.ToDouble(parts[temp].Replace("\"", ""));
                        if ((tempBuchung.BETRAG == 0)) { continue; }
                    }
                    // Amounts are signed by side: "H" negates the amount, so 119.00 H becomes
                    // -119.00. Any other value keeps the sign.
                    if ((dictBuchungen.TryGetValue("SOLL_HABEN", out temp)))
                    {
                        tempBuchung.BetragVorzeichen = parts[temp].Replace("\"", "");
                        if ((tempBuchung.BetragVorzeichen == "H")) { tempBuchung.BETRAG = tempBuchung.BETRAG * -1; }
                    }
                    if ((dictBuchungen.TryGetValue("STORNO_UST", out temp)))
                    {
                        tempBuchung.GeneralumkehrGU = parts[temp].Replace("\"", "");
                        if ((tempBuchung.GeneralumkehrGU == "17"))
                        {
                            tempBuchung.BETRAG = tempBuchung.BETRAG;
                        }
                    }
                    if ((dictBuchungen.TryGetValue("BUCHUNGSNUMMER", out temp)))
                    {
                        tempBuchung.Buchungssatznummer = parts[temp].Replace("\"", "");
                    }
                    if ((dictBuchungen.TryGetValue("JOURNAL_NR", out temp)))
                    {
                        var tempbu = string.Empty;
                        tempbu = parts[temp].Replace("\"", "");
                        // SortNumber joins the booking number and the journal number without a
                        // separator, so "15" and "3" give "153". Einzelbuchungen groups the lines
                        // of one booking by it, and BELEGNR2 repeats it.
                        tempBuchung.SortNumber = tempBuchung.Buchungssatznummer + tempbu;
                        tempBuchung.BELEGNR2 = tempBuchung.SortNumber;
                    }
                    if ((dictBuchungen.TryGetValue("BELEG_NR", out temp)))
                    {
                        tempBuchung.BELEGNR = parts[temp].Replace("\"", "");
                    }
                    if ((dictBuchungen.TryGetValue("KOSTENSTELLE", out temp)))
                    {
                        tempBuchung.KOST1 = parts[temp].Replace("\"", "");
                        tempBuchung.GKOST1 = parts[temp].Replace("\"", "");
                    }
                    if ((dictBuchungen.TryGetValue("BELEG_DAT", out temp)))
                    {
                        // The receipt date must be "day.month.yy". "20" is put before the
                        // two-digit year, so "15.11.21" becomes "15.11.2021". A value with fewer
                        // than three parts throws.
                        var tempSplit = parts[temp].Replace("\"", "").Split('.');
                        var tempTag = tempSplit[0];
                        var tempMonat = tempSplit[1];
                        var tempJahr = tempSplit[2];
                        tempBuchung.BELEGDATUM = tempTag + "." + tempMonat + ".20" + tempJahr;
                        // Convert.ToDateTime parses with the current culture, and
                        // BelegdatumsPruefung gets the parsed date and faktoren. The booking date
                        // is then set to the receipt date.
                        tempBuchung.BelegdatumsPruefung(Convert.ToDateTime(tempBuchung.BELEGDATUM), faktoren);
                        tempBuchung.BUCHUNGSDATUMTAG = tempBuchung.BELEGDATUM;
                        // The period filter below uses the fiscal month of the receipt date,
                        // counted from the fiscal-year start month. For example, a receipt dated
                        // "15.11.2021" gives WjMonat 11 for a fiscal year starting in January.
                        tempBuchung.WjMonat = (DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month - Convert.ToDateTime(faktoren.WjBeginn).Month + 12) % 12 + 1;
                        tempBuchung.KaldenderJahrJahr = DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        tempBuchung.KaldenderJahrMonat = DateTime.Parse(tempBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    }
                    if ((dictBuchungen.TryGetValue("BU_TEXT", out temp)))
                    {
                        // Semicolons in the text become hyphens, so the text holds no field
                        // delimiter.
                        tempBuchung.BUCHUNGSTEXT = parts[temp].Replace("\"", "").Replace(";", "-");
                    }
                    if ((dictBuchungen.TryGetValue("UST_ID", out temp)))
                    {
                        tempBuchung.BUCH_USTID = parts[temp].Replace("\"", "");
                    }
                    // A non-empty document id is turned into a receipt link by BelegeKonvertieren,
                    // which may also return an empty string.
                    if ((dictBuchungen.TryGetValue("DOKUMENTEN_ID", out temp)))
                    {
                        tempBuchung.SuchstringBelegLink = parts[temp].Replace("\"", "");
                        if ((tempBuchung.SuchstringBelegLink != ""))
                        {
                            tempBuchung.BELEGLINK = BelegeKonvertieren(tempBuchung.SuchstringBelegLink, faktoren, listeOriginalBelegeNamen);
                        }
                    }
                    if ((dictBuchungen.TryGetValue("UST_SATZ", out temp)))
                    {
                        tempBuchung.BU_FREIESFELD1 = parts[temp].Replace("\"", "");
                    }
                    if ((dictBuchungen.TryGetValue("STEUER_ART", out temp)))
                    {
                        tempBuchung.BU_FREIESFELD2 = parts[temp].Replace("\"", "");
                    }
                    if ((dictBuchungen.TryGetValue("SONDER_VERHALT_UST", out temp)))
                    {
                        tempBuchung.BU_FREIESFELD3 = parts[temp].Replace("\"", "");
                    }
                    // Both calls get the raw source numbers, not the converted ones.
                    // Einzelbuchungen later reads TypKonto, "D" or "K", on these records.
                    tempBuchung.KontoTypKontoEinzelbuchung(Convert.ToUInt64(tempBuchung.AltKonto), faktoren);
                    tempBuchung.KontoTypGegenkontoEinzelbuchung(Convert.ToUInt64(tempBuchung.AltGegenkonto), faktoren);
                    // A line that touches NeuSkrSvSach, NeuSkrSvDeb or NeuSkrSvKred on either side
                    // gets BUCHUNGSSL "7", and its amount is copied to BetragSaldovortrag. Every
                    // other line gets "4". The three tests run in that order, but all three give
                    // the same result.
                    if ((Convert.ToInt64(tempBuchung.KONTO) == faktoren.NeuSkrSvSach || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.NeuSkrSvSach))
                    {
                        tempBuchung.BUCHUNGSSL = "7";
                        tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                    }
                    else if ((Convert.ToInt64(tempBuchung.KONTO) == faktoren.NeuSkrSvDeb || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.NeuSkrSvDeb))
                    {
                        tempBuchung.BUCHUNGSSL = "7";
                        tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                    }
                    else if ((Convert.ToInt64(tempBuchung.KONTO) == faktoren.NeuSkrSvKred || Convert.ToInt64(tempBuchung.GEGENKONTO) == faktoren.NeuSkrSvKred))
                    {
                        tempBuchung.BUCHUNGSSL = "7";
                        tempBuchung.BetragSaldovortrag = tempBuchung.BETRAG;
                    }
                    else
                    {
                        tempBuchung.BUCHUNGSSL = "4";
                    }
                    // Only lines whose fiscal month lies between PeriodeVon and PeriodeBis, both
                    // ends included, are kept. With PeriodeVon 1 and PeriodeBis 12, every dated
                    // line passes.
                    if (tempBuchung.WjMonat >= faktoren.PeriodeVon && tempBuchung.WjMonat <= faktoren.PeriodeBis)
                    {
                        listeBuchungen.Add(tempBuchung);
                    }
                }
                catch (Exception ex)
                {
                    // On "OK" the line is skipped. Otherwise the method returns before
                    // Einzelbuchungen, so no booking of this run reaches ListeBuchung.
                    if (tempBuchung.ErrorResult(ex, i).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            Einzelbuchungen(listeBuchungen, thirdPartyProvidersImport, faktoren);
        }
        /// <summary>
        /// Merges the lines of each booking, grouped by SortNumber, into records for ListeBuchung.
        /// With 1 or 2 lines, only the first line is taken, because a pair is treated as two sides
        /// of the same booking. With 3 lines, the line with the largest absolute amount leads. With
        /// 4 or more lines, the line with the highest account number leads.
        /// </summary>
        private void Einzelbuchungen(List<Buchung> buchungsliste, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            var tempEin = new Buchung();
            // GroupBy keeps the groups in the order of their first line, and the lines within each
            // group in input order.
            var query1 =
                    from position in buchungsliste
                    group position by position.SortNumber into Group
                    select Group;

            foreach (var item in query1)
            {
                tempEin = new Buchung();
                var tempGegenkonto = "";
                var hatDebiKredi = 0;
                var hatAnderesKonto = 0;
                var anzahl = item.Count();
                // Each group is one booking, and the number of its lines chooses how it is
                // written.
                switch (anzahl)
                {
                    case 1:
                        tempEin = item.First(); thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                        break;
                    case 2:
                        tempEin = item.First(); thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                        break;
                    // With three lines, they are sorted by absolute amount, largest first.
                    // OrderByDescending is stable, so equal amounts keep their input order.
                    case 3:
                        var tempListe3 = new List<Buchung>();
                        foreach (var y in item)
                        {
                            tempListe3.Add(y);
                        }

                        tempListe3 = tempListe3.OrderByDescending(maxBetrag => Math.Abs(maxBetrag.BETRAG)).ToList();
                        for (int i = 0; i < tempListe3.Count; i++)
                        {
                            // When the largest line is a debtor or creditor, it is written alone,
                            // with no counter account and no cost centres, and its account becomes
                            // the counter account of the other two lines. When it is neither, it
                            // is not written and hatDebiKredi stays 0.
                            if (i == 0)
                            {
                                tempEin = new Buchung(tempListe3[i]);
                                if (tempEin.TypKonto == "D" || tempEin.TypKonto == "K")
                                {
                                    tempGegenkonto = tempEin.KONTO;
                                    tempEin.GEGENKONTO = "";
                                    tempEin.UKONTO_GKONTO = "";
                                    tempEin.BETRAG = tempEin.BETRAG;
                                    tempEin.KOST1 = "";
                                    tempEin.KOST2 = "";
                                    tempEin.GKOST1 = "";
                                    tempEin.GKOST2 = "";
                                    thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                                    hatDebiKredi = 1;
                                }
                            }
                            else if (i > 0)
                            {
                                tempEin = new Buchung(tempListe3[i]);
                                if (hatDebiKredi == 1)
                                {
                                    if (tempEin.KONTO == tempGegenkonto) { continue; }
                                    else { tempEin.GEGENKONTO = tempGegenkonto; }
                                }
                                thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                            }
                        }
                        break;
                    // With four or more lines, they are sorted by account number, highest first.
                    default:
                        var tempListeH = new List<Buchung>();
                        foreach (var y in item)
                        {
                            tempListeH.Add(y);
                        }
                        // This sort compares account numbers as numbers. For example,
                        // "100000" comes before "70000", and "10000" comes before "9000".
                        tempListeH = tempListeH.OrderByDescending(maxBetrag => Convert.ToUInt64(maxBetrag.KONTO)).ToList();
                        for (int i = 0; i < tempListeH.Count; i++)
                        {
                            if (i == 0)
                            {
                                tempEin = new Buchung(tempListeH[i]);
                                double sumBetrag = 0;
                                if (tempEin.TypKonto == "D" || tempEin.TypKonto == "K")
                                {
                                    tempEin = new Buchung(tempListeH[i]);
                                    for (int i2 = 0; i2 < tempListeH.Count; i2++)
                                    {
                                        // All lines with the same account type as the leading line
                                        // are summed into one personal-account line. The last such
                                        // account becomes its number, and the summed lines are
                                        // marked "Skip" so that they are not added again. For
                                        // example, 100 + 50 on creditor accounts gives one line of
                                        // 150.
                                        if (tempListeH[i2].TypKonto == tempEin.TypKonto)
                                        {
                                            sumBetrag = Math.Round(sumBetrag + tempListeH[i2].BETRAG, 2);
                                            tempEin.KONTO = tempListeH[i2].KONTO;
                                            tempListeH[i2].BU_FREIESFELD19 = "Skip";
                                            hatDebiKredi = 1;
                                        }
                                    }
                                    // KONTO now holds the last matching account in descending
                                    // order, which is the lowest-numbered account of that type;
                                    // for example, K 70002 and K 70001 give 70001. That account
                                    // becomes the counter account for the remaining lines.
                                    tempGegenkonto = tempEin.KONTO;
                                    tempEin.GEGENKONTO = "";
                                    tempEin.UKONTO_GKONTO = "";
                                    tempEin.BETRAG = sumBetrag;
                                    tempEin.KOST1 = "";
                                    tempEin.KOST2 = "";
                                    tempEin.GKOST1 = "";
                                    tempEin.GKOST2 = "";
                                    thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                                    hatDebiKredi = 1;
                                }
                                else
                                {
                                    // When the highest account is not a personal account, this
                                    // line is not written. Its account becomes the counter account
                                    // of every other line, and all of those lines are written,
                                    // even one on the same account.
                                    tempGegenkonto = tempEin.KONTO;
                                    hatAnderesKonto = 1;
                                }
                            }
                            else if (i > 0)
                            {
                                tempEin = new Buchung(tempListeH[i]);
                                if (hatAnderesKonto == 1)
                                {
                                    tempEin.GEGENKONTO = tempGegenkonto;
                                    tempEin.BETRAG = tempEin.BETRAG;
                                    thirdPartyProvidersImport.ListeBuchung.Add(tempEin); continue;
                                }
                                else
                                {
                                    if (tempEin.BU_FREIESFELD19 == "Skip" || tempEin.KONTO == tempGegenkonto) { continue; }
                                    else
                                    {
                                        // hatDebiKredi is always 1 here, because this branch is
                                        // only reached after a personal lead.
                                        if (hatDebiKredi == 1)
                                        {
                                            tempEin.GEGENKONTO = tempGegenkonto;
                                            thirdPartyProvidersImport.ListeBuchung.Add(tempEin);
                                        }
                                    }
                                }
                            }
                        }
                        break;
                }
            }
        }
        /// <summary>
        /// Turns a document id into a receipt link. The id is looked up in column 1 of the
        /// receipt-name list, from the second line on, and replaced by the file name in column 27
        /// of the first matching line. The result is kept only when it ends with "pdf" or "tif";
        /// otherwise an empty string is returned.
        /// </summary>
        private string BelegeKonvertieren(string tempBelege, Faktoren faktoren, List<string> listeOriginalBelegeNamen)
        {
            var belege = tempBelege;
            for (int i = 1; i < listeOriginalBelegeNamen.Count; i++)
            {
                string[] row = listeOriginalBelegeNamen[i].Split(';');
                try
                {
                    // Column 1 is compared as it stands, quotes included, although the id arrived
                    // without quotes. A line too short for column 1, or on a match too short for
                    // column 27, throws, and the search goes on with the next line.
                    if ((belege == row[1]))
                    {
                        // Quotes and ")" are removed from the file name, and "ä" and "ü" become
                        // "_"; all other characters stay.
                        belege = row[27].Replace("\"", "");
                        belege = belege.Replace(")", "");
                        belege = belege.Replace("ä", "_");
                        belege = belege.Replace("ü", "_");
                        break;
                    }
                }
                catch (Exception ex)
                {
                    continue;
                }
            }
            // The ending test is case-sensitive, so "R1.PDF" gives an empty link. An id with no
            // match is tested the same way.
            if ((belege.EndsWith("pdf") || belege.EndsWith("tif")))
            {
                if ((belege.Contains("pdf")))
                {
                    // A path is only added when DokumenteSBA is not 1, DokumenteFilesystem is 1
                    // and AusgabeFormat is "Addison". Every other setting returns the bare file
                    // name.
                    if (faktoren.DokumenteSBA != 1)
                    {
                        if (faktoren.DokumenteFilesystem == 1)
                        {


                            if (faktoren.AusgabeFormat == "Addison")
                            {
                                belege = "file://" + faktoren.PathAddisonDaten + faktoren.MandantNummerNeu + "\\" + "Belege" + "\\" + belege;
                            }
                            else if (faktoren.AusgabeFormat == "Akte")
                            {

                            }
                        }
                        else if (faktoren.DokumenteDocuware == 1)
                        {

                        }

                    }

                }
                else if ((belege.Contains("tif")))
                {
                    if (faktoren.DokumenteSBA != 1)
                    {
                        if (faktoren.DokumenteFilesystem == 1)
                        {
                            if (faktoren.AusgabeFormat == "Addison")
                            {
                                belege = "file://" + faktoren.PathAddisonDaten + faktoren.MandantNummerNeu + "\\" + "Belege" + "\\" + belege;
                            }
                            else if (faktoren.AusgabeFormat == "Akte")
                            {

                            }
                        }
                        else if (faktoren.DokumenteDocuware == 1)
                        {

                        }

                    }

                }
                else
                {
                    if (faktoren.DokumenteSBA != 1)
                    {
                        if (faktoren.DokumenteFilesystem == 1)
                        {
                            belege = "file://" + faktoren.PathAddisonDaten + faktoren.MandantNummerNeu + "\\" + "Belege" + "\\" + belege;
                        }
                        else if (faktoren.DokumenteDocuware == 1)
                        {

                        }

                    }

                }
            }
            else
            {
                belege = "";
            }
            return belege;
        }

        /// <summary>
        /// Builds the asset master, the asset development record and the opening carry-forward
        /// movement for each line of the master file. Each line is matched by its id in column 1
        /// with the first development line that has the same id in its column 1.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                var tempWirtschaftsgut = new Wirtschaftsgut();
                var tempIvEntwick = new Inventarentwicklung();
                var tempIvBewegung = new InventarBewegung();
                StringReader testString;
                string[] parts;
                // This is the same two-step parse as in Buchungen. A line that fails both attempts
                // leaves the method with an exception.
                try
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                try
                {
                    tempWirtschaftsgut.Buchungskreis = 0;
                    // Column 1 serves as both WgId and Inventarnummer, and the later asset steps
                    // find the same asset through it.
                    tempWirtschaftsgut.WgId = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.Inventarnummer = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.InventarBezeichnung = parts[2].Replace("\"", "");

                    // Leading zeros are dropped through UInt64, the number is converted to the new
                    // account frame, and only the part before any dot is used.
                    var altFibuKonto = Convert.ToUInt64(parts[3].Replace("\"", ""));
                    var ukTemp = kontenrahmen.KonverterKonto(Convert.ToString(altFibuKonto), faktoren.KrWechselAktiv).Split('.');
                    tempWirtschaftsgut.FibuKonto = Convert.ToUInt64(ukTemp[0]);
                    tempWirtschaftsgut.NEU_KontoNummernErweiternKonto(Convert.ToUInt64(tempWirtschaftsgut.FibuKonto), faktoren);

                    tempWirtschaftsgut.AKHKDatum = parts[4].Replace("\"", "");
                    tempWirtschaftsgut.Afa_Art = parts[5].Replace("\"", "");
                    // An empty method becomes "80". Known texts are replaced by codes as
                    // substrings: "Linear" and "Gebäude-linear" by "1", "GWG-Vollabschreibung" by
                    // "4", and "Geom.-degressiv" by "2". Any other text is kept as it stands.
                    if (string.IsNullOrEmpty(tempWirtschaftsgut.Afa_Art)) { tempWirtschaftsgut.Afa_Art = "80"; }
                    else
                    {
                        tempWirtschaftsgut.Afa_Art = tempWirtschaftsgut.Afa_Art.Replace("Linear", "1");
                        tempWirtschaftsgut.Afa_Art = tempWirtschaftsgut.Afa_Art.Replace("GWG-Vollabschreibung", "4");
                        tempWirtschaftsgut.Afa_Art = tempWirtschaftsgut.Afa_Art.Replace("Geom.-degressiv", "2");
                        tempWirtschaftsgut.Afa_Art = tempWirtschaftsgut.Afa_Art.Replace("Gebäude-linear", "1");
                    }
                    tempWirtschaftsgut.Afa_BeginnDatum = parts[7].Replace("\"", "");
                    // When a depreciation start is given and differs from the acquisition date, it
                    // replaces that date; AKHKDatum "15.02.2020" with start "01.03.2020" gives
                    // "01.03.2020". Both dates are parsed with the current culture.
                    if (!string.IsNullOrEmpty(parts[7].Replace("\"", "")) && Convert.ToDateTime(tempWirtschaftsgut.Afa_BeginnDatum) != Convert.ToDateTime(tempWirtschaftsgut.AKHKDatum)) { tempWirtschaftsgut.AKHKDatum = tempWirtschaftsgut.Afa_BeginnDatum; }
                    // The useful life in months comes from column 8, and a non-numeric value fails
                    // the line.
                    tempWirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(parts[8].Replace("\"", ""));
                    tempWirtschaftsgut.SAfaArtText = parts[13].Replace("\"", "");

                    // The development columns feed these fields: 2 AKHKBeginnWj, 3 Akhk_Zugang, 4
                    // Akhk_Abgang, 5 Akhk_UmbuchungPlus, 6 AKHKEndeWj, 7 Afa_BeginnWj, 8
                    // Afa_Zugang, 9 Afa_Abgang and 11 Afa_EndeWj. Only the first line with the id
                    // is used.
                    for (var z = 0; z < listeOriginalAnlagenEntwicklung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(6).Replace("\"", ""));
                            tempIvEntwick.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            var af = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            if (tempWirtschaftsgut.AKHKBeginnWj == 0) { tempIvEntwick.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", "")); }

                            tempIvEntwick.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            tempIvEntwick.Afa_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(9).Replace("\"", ""));
                            tempIvEntwick.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(11).Replace("\"", ""));
                            tempIvEntwick.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(3).Replace("\"", ""));
                            tempIvEntwick.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(4).Replace("\"", ""));
                            tempIvEntwick.Akhk_UmbuchungPlus = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(5).Replace("\"", ""));
                            // A negative transfer is moved to Akhk_UmbuchungMinus, so -300 gives
                            // Minus -300 and Plus 0.
                            if (tempIvEntwick.Akhk_UmbuchungPlus < 0)
                            {
                                tempIvEntwick.Akhk_UmbuchungMinus = tempIvEntwick.Akhk_UmbuchungPlus;
                                tempIvEntwick.Akhk_UmbuchungPlus = 0;
                            }
                            // The book value at the start is cost minus depreciation at the start,
                            // rounded to cents; for example, 10000 - 4000 = 6000. The end value is
                            // computed the same way from the end columns.
                            var tempstwert = Math.Round(tempWirtschaftsgut.AKHKBeginnWj - tempIvEntwick.Afa_BeginnWj, 2);
                            tempIvEntwick.Buchwert_BeginnWj = tempstwert;
                            tempIvEntwick.Buchwert_EndeWj = Math.Round(tempWirtschaftsgut.AKHKEndeWj - tempIvEntwick.Afa_EndeWj, 2);
                            // Buchwert_Abgang is set only when there is a disposal. It is the
                            // start book value minus the year's depreciation, so 6000 - 1000 =
                            // 5000.
                            if (tempIvEntwick.Akhk_Abgang != 0) { tempIvEntwick.Buchwert_Abgang = tempstwert - tempIvEntwick.Afa_Zugang; }
                            tempIvEntwick.Buchwert_Afa = tempIvEntwick.Afa_Zugang;
                            // NAfaVj takes the depreciation at the start from column 7, and
                            // NAfaWjEnd takes the depreciation at the end.
                            tempWirtschaftsgut.NAfaVj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            tempWirtschaftsgut.StWertWjBeg = tempstwert;
                            tempWirtschaftsgut.NAfaWjEnd = tempIvEntwick.Afa_EndeWj;
                            // The special depreciation columns 12 and 13 are read only when column
                            // 13 of the master line has text.
                            if ((tempWirtschaftsgut.SAfaArtText != ""))
                            {
                                tempWirtschaftsgut.SAfaGes = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(12).Replace("\"", ""));
                                tempWirtschaftsgut.SAfaWjEnd = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(13).Replace("\"", ""));
                            }
                            break;
                        }
                    }
                    // An asset with neither cost at the start nor an addition is left out of all
                    // three lists.
                    if (tempWirtschaftsgut.AKHKBeginnWj == 0 && tempIvEntwick.Akhk_Zugang == 0) { continue; }
                    // These flags get the fixed value "1", and Restwert the number 1, for every
                    // asset.
                    tempWirtschaftsgut.Restwert = 1;
                    tempWirtschaftsgut.UebDegLin = "1";
                    tempWirtschaftsgut.WirkGlAfaBetrag = "1";
                    tempWirtschaftsgut.Rundung = "1";
                    tempWirtschaftsgut.UstObjekt = "1";
                    tempIvEntwick.Buchungskreis = 0;
                    tempIvEntwick.Inventarnummer = tempWirtschaftsgut.Inventarnummer;
                    tempIvEntwick.Bezeichnung = tempWirtschaftsgut.InventarBezeichnung;
                    tempIvEntwick.FibuKonto = tempWirtschaftsgut.FibuKonto;
                    tempIvEntwick.GesNd = tempWirtschaftsgut.NutzungsdauerMonate;
                    tempIvEntwick.GesRestNd = tempWirtschaftsgut.NutzungsdauerMonate;
                    tempIvEntwick.Akhk_Datum = tempWirtschaftsgut.AKHKDatum;
                    tempIvEntwick.Akhk_BeginnWj = tempWirtschaftsgut.AKHKBeginnWj;
                    tempIvEntwick.Akhk_EndeWj = tempWirtschaftsgut.AKHKEndeWj;
                    tempIvEntwick.Afa_Art = tempWirtschaftsgut.Afa_Art;
                    tempIvEntwick.UstObjekt = "1";
                    thirdPartyProvidersImport.ListeInventarstamm.Add(tempWirtschaftsgut);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(tempIvEntwick);
                    // Adds an opening movement "100" dated at the fiscal-year start. StWert is the
                    // start book value, AhkBetrag is the start cost, and NAfa is their difference,
                    // so 10000 and 6000 give NAfa 4000. It is only added when the start cost is
                    // not 0, so an asset that only has an addition gets no opening movement.
                    var tempInvBew = new InventarBewegung();
                    tempInvBew.Buchungskreis = 0;
                    tempInvBew.WgId = tempWirtschaftsgut.Inventarnummer;
                    tempInvBew.BewegKey = "1";
                    tempInvBew.BewegDatum = faktoren.WjBeginn;
                    tempInvBew.BewegArtNr = "100";
                    tempInvBew.BewegArtText = "\"Vortrag\"";
                    tempInvBew.IntNrBeweg = "1";
                    tempInvBew.KzIntExt = "i";
                    // Double.ToString uses the current culture, so the decimal separator in these
                    // strings follows it.
                    tempInvBew.StWert = tempWirtschaftsgut.StWertWjBeg.ToString();
                    tempInvBew.AhkBetrag = tempWirtschaftsgut.AKHKBeginnWj.ToString();
                    tempInvBew.NAfa = tempWirtschaftsgut.AKHKBeginnWj - tempWirtschaftsgut.StWertWjBeg;
                    if (Convert.ToDouble(tempInvBew.AhkBetrag) != 0) 
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempInvBew);

                }
                catch (Exception ex)
                {
                    // OK goes on with the next line, and Cancel ends only this step. DatenEinlesen
                    // still runs the remaining asset steps.
                    var result = MessageBox.Show(
                "Fehler bei Inventarnummer: " + tempWirtschaftsgut.Inventarnummer + Environment.NewLine +
                "Bezeichnung: " + tempWirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                "in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + ex.Message,
                "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

                    switch (result)
                    {
                        case DialogResult.OK:
                            break;
                        case DialogResult.Cancel:
                            return;
                        default:
                            break;
                    }
                }
            }

        }
        /// <summary>
        /// Adds one movement "7000" dated at the fiscal-year end for each master line. It carries
        /// the year's depreciation (development column 8) as NAfa and the start cost and useful
        /// life as its basis. No amount is tested, so every line that parses gets this movement,
        /// including assets the master step left out.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                var tempWirtschaftsgut = new Wirtschaftsgut();
                var tempIvEntwick = new Inventarentwicklung();
                var tempIvBewegung = new InventarBewegung();
                StringReader testString;
                string[] parts;
                try
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                try
                {
                    tempWirtschaftsgut.Buchungskreis = 0;
                    tempWirtschaftsgut.WgId = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.Inventarnummer = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.InventarBezeichnung = parts[2].Replace("\"", "");
                    tempWirtschaftsgut.AKHKDatum = parts[4].Replace("\"", "");
                    tempWirtschaftsgut.Afa_BeginnDatum = parts[7].Replace("\"", "");
                    if (!string.IsNullOrEmpty(parts[7].Replace("\"", "")) && Convert.ToDateTime(tempWirtschaftsgut.Afa_BeginnDatum) != Convert.ToDateTime(tempWirtschaftsgut.AKHKDatum)) { tempWirtschaftsgut.AKHKDatum = tempWirtschaftsgut.Afa_BeginnDatum; }
                    tempWirtschaftsgut.NutzungsdauerMonate = Convert.ToInt32(parts[8].Replace("\"", ""));
                    // Only the first development line with the id is read. Without one, the
                    // amounts keep their initial values.
                    for (var z = 0; z < listeOriginalAnlagenEntwicklung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(2).Replace("\"", ""));
                            tempIvEntwick.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            tempIvEntwick.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            tempIvEntwick.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(11).Replace("\"", ""));
                            var tempstwert = Math.Round(tempWirtschaftsgut.AKHKBeginnWj - tempIvEntwick.Afa_BeginnWj, 2);
                            tempWirtschaftsgut.StWertWjBeg = tempstwert;
                            tempWirtschaftsgut.NAfaWjEnd = tempIvEntwick.Afa_EndeWj;
                            break;
                        }
                    }
                    // Bmgl takes the start cost and BmglRestNd the full useful life in months.
                    tempIvBewegung.Bmgl = tempWirtschaftsgut.AKHKBeginnWj.ToString();
                    tempIvBewegung.BmglRestNd = tempWirtschaftsgut.NutzungsdauerMonate.ToString();
                    tempIvBewegung.Buchungskreis = 0;
                    tempIvBewegung.WgId = tempWirtschaftsgut.Inventarnummer;
                    tempIvBewegung.BewegKey = "1";
                    tempIvBewegung.BewegDatum = faktoren.WjEnde;
                    tempIvBewegung.BewegArtNr = "7000";
                    tempIvBewegung.BewegArtText = "\"Normal-Afa\"";
                    tempIvBewegung.IntNrBeweg = "1";
                    tempIvBewegung.KzIntExt = "i";
                    tempIvBewegung.StWert = "";
                    tempIvBewegung.AhkBetrag = "";
                    tempIvBewegung.NAfa = tempIvEntwick.Afa_Zugang;
                    // The ledger account is derived as in the master step and then expanded with
                    // MultiplikatorSachkonten.
                    var altFibuKonto = Convert.ToUInt64(parts[3].Replace("\"", ""));
                    var ukTemp = kontenrahmen.KonverterKonto(Convert.ToString(altFibuKonto), faktoren.KrWechselAktiv).Split('.');
                    tempIvBewegung.KontoNrNeu = Convert.ToUInt64(ukTemp[0]);
                    tempIvBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(tempIvBewegung.KontoNrNeu), faktoren.MultiplikatorSachkonten);
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(tempIvBewegung);
                }
                catch (Exception ex)
                {
                    var result = MessageBox.Show(
                "Fehler bei Inventarnummer: " + tempWirtschaftsgut.Inventarnummer + Environment.NewLine +
                "Bezeichnung: " + tempWirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                "in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + ex.Message,
                "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

                    switch (result)
                    {
                        case DialogResult.OK:
                            break;
                        case DialogResult.Cancel:
                            return;
                        default:
                            break;
                    }
                }
            }
        }
        /// <summary>
        /// Adds an addition movement "1300" dated at the fiscal-year start for each asset whose
        /// development line shows an addition, and counts it in AnzahlInventarstammZugang.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                var tempWirtschaftsgut = new Wirtschaftsgut();
                var tempIvEntwick = new Inventarentwicklung();
                var tempIvBewegung = new InventarBewegung();
                StringReader testString;
                string[] parts;
                try
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                try
                {
                    tempWirtschaftsgut.Buchungskreis = 0;
                    tempWirtschaftsgut.WgId = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.Inventarnummer = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.InventarBezeichnung = parts[2].Replace("\"", "");
                    tempWirtschaftsgut.AKHKDatum = parts[4].Replace("\"", "");

                    // Only the first development line with the id is used.
                    for (var z = 0; z < listeOriginalAnlagenEntwicklung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(6).Replace("\"", ""));
                            tempIvEntwick.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            var af = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            // The year's depreciation is taken only for an asset with no cost at
                            // the start. For other assets Afa_Zugang is not set here, so NAfa
                            // below gets its initial value.
                            if (tempWirtschaftsgut.AKHKBeginnWj == 0) { tempIvEntwick.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", "")); }
                            tempIvEntwick.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(11).Replace("\"", ""));
                            tempIvEntwick.Akhk_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(3).Replace("\"", ""));
                            var tempstwert = Math.Round(tempWirtschaftsgut.AKHKBeginnWj - tempIvEntwick.Afa_BeginnWj, 2);
                            tempWirtschaftsgut.StWertWjBeg = tempstwert;
                            tempWirtschaftsgut.NAfaWjEnd = tempIvEntwick.Afa_EndeWj;
                            break;
                        }
                    }
                    tempIvBewegung.Buchungskreis = 0;
                    tempIvBewegung.WgId = tempWirtschaftsgut.Inventarnummer;
                    tempIvBewegung.BewegKey = "1";
                    tempIvBewegung.BewegDatum = faktoren.WjBeginn;
                    tempIvBewegung.BewegArtNr = "1300";
                    tempIvBewegung.BewegArtText = "\"Teilzugang\"";
                    tempIvBewegung.IntNrBeweg = "1";
                    tempIvBewegung.KzIntExt = "i";
                    tempIvBewegung.StWert = "0";
                    // For example, cost at the start 0, an addition of 2000 and depreciation of
                    // 400 give StWert "0", AhkBetrag "2000" and NAfa 400.
                    tempIvBewegung.AhkBetrag = tempIvEntwick.Akhk_Zugang.ToString();
                    tempIvBewegung.NAfa = tempIvEntwick.Afa_Zugang;
                    var altFibuKonto = Convert.ToUInt64(parts[3].Replace("\"", ""));
                    var ukTemp = kontenrahmen.KonverterKonto(Convert.ToString(altFibuKonto), faktoren.KrWechselAktiv).Split('.');
                    tempIvBewegung.KontoNrNeu = Convert.ToUInt64(ukTemp[0]);
                    tempIvBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(tempIvBewegung.KontoNrNeu), faktoren.MultiplikatorSachkonten);
                    // An asset without an addition adds nothing and is not counted.
                    if (tempIvEntwick.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempIvBewegung);
                        faktoren.AnzahlInventarstammZugang += 1;
                    }
                }
                catch (Exception ex)
                {
                    var result = MessageBox.Show(
                "Fehler bei Inventarnummer: " + tempWirtschaftsgut.Inventarnummer + Environment.NewLine +
                "Bezeichnung: " + tempWirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                "in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + ex.Message,
                "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

                    switch (result)
                    {
                        case DialogResult.OK:
                            break;
                        case DialogResult.Cancel:
                            return;
                        default:
                            break;
                    }
                }
            }
        }
        /// <summary>
        /// Adds a full-disposal movement "4100" for each asset whose disposal amount is not 0, and
        /// counts it in AnzahlInventarstammAbgang. The disposal amount comes from development
        /// column 4, unless the asset has a dated line in the movement file.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                var tempWirtschaftsgut = new Wirtschaftsgut();
                var tempIvEntwick = new Inventarentwicklung();
                var tempIvBewegung = new InventarBewegung();
                StringReader testString;
                string[] parts;
                try
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                try
                {
                    tempWirtschaftsgut.Buchungskreis = 0;
                    tempWirtschaftsgut.WgId = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.Inventarnummer = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.InventarBezeichnung = parts[2].Replace("\"", "");
                    tempWirtschaftsgut.AKHKDatum = parts[4].Replace("\"", "");

                    // The year's depreciation from development column 8 is kept separately for
                    // StWert and NAfa below.
                    double tempAfaZugangF = 0;

                    for (var z = 0; z < listeOriginalAnlagenEntwicklung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(2).Replace("\"", ""));
                            tempWirtschaftsgut.AKHKEndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(6).Replace("\"", ""));
                            tempIvEntwick.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            tempAfaZugangF = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            tempIvEntwick.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(9).Replace("\"", ""));
                            tempIvEntwick.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(4).Replace("\"", ""));
                            var tempstwert = Math.Round(tempWirtschaftsgut.AKHKBeginnWj - tempIvEntwick.Afa_BeginnWj, 2);
                            tempWirtschaftsgut.StWertWjBeg = tempstwert;
                            tempWirtschaftsgut.NAfaWjEnd = tempIvEntwick.Afa_EndeWj;
                            break;
                        }
                    }

                    // Only the first movement line with the same id is looked at. If its date in
                    // column 2 is set, its column 12 amount, negated, replaces the disposal
                    // amount, and its date becomes the movement date. If that date is empty, the
                    // development value stays and no date is set.
                    for (var z = 0; z < listeOriginalAnlagenBewegung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenBewegung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            if (listeOriginalAnlagenBewegung[z].Split(';').ElementAt(2).Replace("\"", "") != "")   // Inventar-Bewegung-Datum
                            {
                                tempIvEntwick.Akhk_Abgang = Convert.ToDouble(listeOriginalAnlagenBewegung[z].Split(';').ElementAt(12).Replace("\"", "")) * -1;  //Invenatrbewegung-Anschaffungskosten
                                tempIvBewegung.BewegDatum = listeOriginalAnlagenBewegung[z].Split(';').ElementAt(2).Replace("\"", "");
                                break;
                            }
                            break;
                        }
                    }
                    tempIvBewegung.Buchungskreis = 0;
                    tempIvBewegung.WgId = tempWirtschaftsgut.Inventarnummer;
                    tempIvBewegung.BewegKey = "1";
                    tempIvBewegung.BewegDatum = tempIvBewegung.BewegDatum;
                    tempIvBewegung.BewegArtNr = "4100";
                    tempIvBewegung.BewegArtText = "\"Vollabgang\"";
                    tempIvBewegung.IntNrBeweg = "1";
                    // This is the only movement marked "e"; all other movements in this class use
                    // "i".
                    tempIvBewegung.KzIntExt = "e";
                    // For example, cost at the start 10000, depreciation at the start 4000 and
                    // depreciation of the year 1000 give StWert "5000" and NAfa 5000. A movement
                    // amount of -10000 gives AhkBetrag "10000".
                    tempIvBewegung.StWert = (tempWirtschaftsgut.StWertWjBeg - tempAfaZugangF).ToString();
                    tempIvBewegung.AhkBetrag = tempIvEntwick.Akhk_Abgang.ToString();
                    tempIvBewegung.NAfa = tempAfaZugangF + tempIvEntwick.Afa_BeginnWj;
                    var altFibuKonto = Convert.ToUInt64(parts[3].Replace("\"", ""));
                    var ukTemp = kontenrahmen.KonverterKonto(Convert.ToString(altFibuKonto), faktoren.KrWechselAktiv).Split('.');
                    tempIvBewegung.KontoNrNeu = Convert.ToUInt64(ukTemp[0]);
                    tempIvBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(tempIvBewegung.KontoNrNeu), faktoren.MultiplikatorSachkonten);
                    if (tempIvEntwick.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(tempIvBewegung);
                        faktoren.AnzahlInventarstammAbgang += 1;
                    }
                }
                catch (Exception ex)
                {
                    var result = MessageBox.Show(
                "Fehler bei Inventarnummer: " + tempWirtschaftsgut.Inventarnummer + Environment.NewLine +
                "Bezeichnung: " + tempWirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                "in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                "Meldung: " + Environment.NewLine + Environment.NewLine + ex.Message,
                "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

                    switch (result)
                    {
                        case DialogResult.OK:
                            break;
                        case DialogResult.Cancel:
                            return;
                        default:
                            break;
                    }
                }
            }
        }
        /// <summary>
        /// Adds one closing movement dated at the fiscal-year end for each master line. The first
        /// development line with the asset's id decides the kind: a disposal in column 4 gives
        /// "8100" with all amounts 0, and otherwise "8000" carries the end values.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count; i++)
            {
                var tempWirtschaftsgut = new Wirtschaftsgut();
                var tempIvEntwick = new Inventarentwicklung();
                var tempIvBewegung = new InventarBewegung();
                StringReader testString;
                string[] parts;
                try
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                catch (Exception)
                {
                    testString = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    TextFieldParser parser = new TextFieldParser(testString);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    parts = parser.ReadFields();
                    parser.Dispose();
                    testString.Dispose();
                    testString = null;
                }
                try
                {
                    tempWirtschaftsgut.Buchungskreis = 0;
                    tempWirtschaftsgut.WgId = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.Inventarnummer = parts[1].Replace("\"", "");
                    tempWirtschaftsgut.InventarBezeichnung = parts[2].Replace("\"", "");
                    tempWirtschaftsgut.AKHKDatum = parts[4].Replace("\"", "");
                    for (var z = 0; z < listeOriginalAnlagenEntwicklung.Count; z++)
                    {
                        if (tempWirtschaftsgut.WgId == listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(1).Replace("\"", ""))
                        {
                            tempWirtschaftsgut.AKHKBeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(2).Replace("\"", ""));
                            tempIvEntwick.Afa_BeginnWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(7).Replace("\"", ""));
                            tempIvEntwick.Afa_Zugang = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(8).Replace("\"", ""));
                            tempIvEntwick.Afa_EndeWj = Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(11).Replace("\"", ""));
                            var tempstwert = Math.Round(tempWirtschaftsgut.AKHKBeginnWj - tempIvEntwick.Afa_BeginnWj, 2);
                            tempWirtschaftsgut.StWertWjBeg = tempstwert;
                            tempWirtschaftsgut.NAfaWjEnd = tempIvEntwick.Afa_EndeWj;
                            if (Convert.ToDouble(listeOriginalAnlagenEntwicklung[z].Split(';').ElementAt(4).Replace("\"", "")) != 0)
                            {
                                tempIvBewegung.BewegArtNr = "8100";
                                tempIvBewegung.BewegArtText = "\"Abgang\"";
                                tempIvBewegung.StWert = "0";
                                tempIvBewegung.AhkBetrag = "0";
                                tempIvBewegung.NAfa = 0;
                                tempIvBewegung.FoerderErst = "0";
                                break;
                            }
                            else
                            {
                                // For example, cost at the start 10000, depreciation of 4000 at
                                // the start, 1000 for the year and 5000 at the end give StWert
                                // "5000", AhkBetrag "10000" and NAfa 5000.
                                tempIvBewegung.BewegArtNr = "8000";
                                tempIvBewegung.BewegArtText = "\"Summe\"";
                                tempIvBewegung.StWert = (tempWirtschaftsgut.StWertWjBeg - tempIvEntwick.Afa_Zugang).ToString();
                                tempIvBewegung.AhkBetrag = tempWirtschaftsgut.AKHKBeginnWj.ToString();
                                tempIvBewegung.NAfa = tempWirtschaftsgut.NAfaWjEnd;
                                tempIvBewegung.SAfa = 0;
                                tempIvBewegung.FoerderErst = "";

                                break;
                            }
                        }
                    }
                    // An asset without a development line still reaches this point, with
                    // BewegArtNr and the amounts not set here.
                    tempIvBewegung.Buchungskreis = 0;
                    tempIvBewegung.WgId = tempWirtschaftsgut.Inventarnummer;
                    tempIvBewegung.BewegKey = "1";
                    tempIvBewegung.BewegDatum = faktoren.WjEnde;
                    tempIvBewegung.BewegArtNr = tempIvBewegung.BewegArtNr;
                    tempIvBewegung.BewegArtText = tempIvBewegung.BewegArtText;
                    tempIvBewegung.IntNrBeweg = "1";
                    tempIvBewegung.KzIntExt = "i";
                    tempIvBewegung.StWert = tempIvBewegung.StWert;
                    tempIvBewegung.AhkBetrag = tempIvBewegung.AhkBetrag;
                    tempIvBewegung.NAfa = tempIvBewegung.NAfa;

                    var altFibuKonto = Convert.ToUInt64(parts[3].Replace("\"", ""));
                    var ukTemp = kontenrahmen.KonverterKonto(Convert.ToString(altFibuKonto), faktoren.KrWechselAktiv).Split('.');
                    tempIvBewegung.KontoNrNeu = Convert.ToUInt64(ukTemp[0]);
                    tempIvBewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToUInt64(tempIvBewegung.KontoNrNeu), faktoren.MultiplikatorSachkonten);

                    // The movement is added for every line that parses, with no amount test.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(tempIvBewegung);
                }
                catch (Exception ex)
                {
                    var result = MessageBox.Show(
                "Fehler bei Inventarnummer: " + tempWirtschaftsgut.Inventarnummer + Environment.NewLine +
                "Bezeichnung: " + tempWirtschaftsgut.InventarBezeichnung + Environment.NewLine +
                "in Zeile: " + i + Environment.NewLine + Environment.NewLine +
                "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine +
                "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine +
                "Meldung: " + Environment.NewLine + ex.Message + Environment.NewLine + Environment.NewLine + Environment.NewLine + ex.Message,
                "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

                    switch (result)
                    {
                        case DialogResult.OK:
                            break;
                        case DialogResult.Cancel:
                            return;
                        default:
                            break;
                    }
                }
            }
        }
    }




}
