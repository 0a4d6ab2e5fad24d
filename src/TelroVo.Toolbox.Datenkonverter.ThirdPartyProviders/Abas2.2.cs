/*
 * Recognises a set of semicolon-separated export files by their names and converts them into
 * person accounts, general-ledger accounts, subaccounts, bookings and year-end balances on a
 * ThirdPartyProvidersImport. MandantenstammAusWirtschaftsjahr fills one Mandantenstamm for a
 * fiscal-year folder: name and place come from index XML files, and control accounts and person
 * account lengths come from kontenstamm_h.csv. DatenEinlesen finds the import files and adds the
 * AltSv accounts and the two fixed accounts 99001 and 99002 to the skip list of the old chart. It
 * then calls the readers in a fixed order. The master readers fill the shared Dict_Beschriftungen,
 * and the balance readers read their labels from it, so the masters must run first. Each reader
 * counts lines for its error dialog: OK skips the faulty line, and any other answer ends that
 * reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Globalization;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for one fiscal-year folder. Its getter-only flags are fixed answers to the host.
    /// Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and encoding are settable
    /// from outside, and encoding is used for every CSV read in this class.
    /// </summary>
    class Abas2 : IThirdPartyProvider
    {
        #region Eigenschaften --> IThirdPartyProvider

        /// <summary>
        /// Returned as a constant. In this class the contra account of each journal booking, and
        /// the Gegenkonto of each balance row, is faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// These flags are constants. Buchungen, Debitoren, Kreditoren, Finanzbuchhaltung and
        /// Sachkonten are enabled and checked. Mandant is checked but disabled. Anlagenbuchhaltung,
        /// OpListen and SaldenListen are neither enabled nor checked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get {return false;} }

        public bool chk_Anlagenbuchhaltung_Checked { get {return false;} }

        public bool chk_Buchungen_Enabled { get { return true; } }

        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }

        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }

        public bool chk_Kreditoren_Checked { get { return true; } }

        public bool chk_Mandant_Enabled { get {return false;} }

        public bool chk_Mandant_Checked { get {return true;} }

        public bool chk_OpListen_Enabled { get {return false;} }

        public bool chk_OpListen_Checked { get {return false;} }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }

        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// Free fields are switched on; Buchungen_R fills BU_FREIESFELD3 of each booking from field
        /// 38 of the journal line.
        /// </summary>
        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return true; } }
            
        /// <summary>
        /// Prefixing is unlocked, but both prefix check boxes are unchecked and disabled. The
        /// readers decide on prefixing only through faktoren.Praefix_Personen_Voranstellen.
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        /// <summary>
        /// Default prefix digits: 1 for customers and 7 for suppliers. When prefixing is on, the
        /// readers put faktoren.Praefix_Debitor or Praefix_Kreditor in front of the old number, so
        /// with prefix 1 the customer 234 becomes 1234.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }

        /// <summary>
        /// Without an override of ToString this is the full type name,
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Abas2. The callers here split it on
        /// dots and keep the last part, Abas2, as the provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// UTF-8 unless the host sets another encoding before reading. It applies to the
        /// File.ReadAllLines call in MandantenstammAusWirtschaftsjahr and to every file passed to
        /// Faktoren.PrepareData.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.UTF8;

        #endregion

        #region Eigenschaften

        // HashTables für Verdichtungskonto und Kontenbezeichnungen
        // Alt Konto = Key, Verdichtungskonto in datanormal umgewandelt,bzw. Bezeichnung Alt Konto
        Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Maps a new account number to its label. The three master readers add KONTO to KURZBEZ
        /// and keep the first entry per number. The three balance readers look up their KONTO here
        /// and get an empty label when it is missing. If a subaccount row of a general-ledger
        /// account is read first, the stored label is empty.
        /// </summary>
        Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        #endregion

    #region Methoden --> IThirdPartyProvider

    /// <summary>
    /// Mindestvoraussetzung um diesen Fremdanbieter zu erkennen.
    /// </summary>
    /// <param name="FremdanbieterInfos"></param>
    /// <returns></returns>
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
        // File names are compared lower-cased and without their folder, so BUCHUNGEN_R.CSV in any
        // folder counts. All four flags must end up true. The index check is a substring test, so
        // any name containing index, such as index_1.xml, is enough.
        string buchungen = "buchungen_r.csv";
        string kontobezeichnungen = "kontenstamm_h.csv";
        string salden = "kontoverkehrszahlen_h.csv";
        string index = "index";

        bool buchungenOk = false;
        bool kontobezeichungenOk = false;
        bool saldenOk = false;
        bool prefixIndexOk = false;

        foreach (string f in FremdanbieterInfos)
        {
            FileInfo fileinfo = new FileInfo(f);

            if (fileinfo.Name.ToLower().Equals(buchungen)) buchungenOk = true;
            if (fileinfo.Name.ToLower().Equals(kontobezeichnungen)) kontobezeichungenOk = true;
            if (fileinfo.Name.ToLower().Equals(salden)) saldenOk = true;
            if (fileinfo.Name.ToLower().Contains(index)) prefixIndexOk = true;
        }

        return (buchungenOk && kontobezeichungenOk && prefixIndexOk && saldenOk);
    }

    /// <summary>
    /// The only provider key this class answers to. SetControls compares against this list.
    /// </summary>
    public List<string> EmbeddedProvider()
    {
        List<string> con = new List<String>();
        con.Add("abas2");
        return con;
    }

    /// <summary>
    /// True only when ProviderName equals abas2 exactly. The == comparison is ordinal and
    /// case-sensitive, so Abas2 gives false.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
        bool result = false;

        List<string> providers = EmbeddedProvider();

        foreach (var name in providers)
        {
            if (name == ProviderName)
            {
                result = true;
                break;
            }
        }
        return result;
    }

    #endregion

    /// <summary>
    /// Builds a list holding the client record of the fiscal-year folder PathZeitraum. One
    /// Mandantenstamm m is filled step by step: recognition check, journal file count, XML index,
    /// account master, and finally dtb_mandant2.csv. Every return path adds m exactly once. The
    /// caller reads m.Result and m.Mandantennummer to tell a usable record from a rejected one.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
        Analyse analyse = new Analyse();

        List<Mandantenstamm> mandantenstamm = new List<Mandantenstamm>();

        List<string> file = new List<string>();

        Mandantenstamm m = new Mandantenstamm();

        // Only a manual recognition runs the provider check. Otherwise the folder counts as
        // recognised and Result starts as true.
        if (ErkennungArt == "manuell")
        {
            analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum,m);
        }
        else
        {
            m.Result = true;
        }

        // When the check fails and the error dialog is answered with OK, the list returns at once
        // with an empty client number. Any other answer skips the whole reading block and goes
        // straight to the final Add, with m as the check left it.
        if (m.Result == false)
        {
            if (analyse.ErrorResult(ProviderName).ToString() == "OK")
            {
                m.Mandantennummer = String.Empty;

                mandantenstamm.Add(m);
                return mandantenstamm;
            }
        }
        else
        {
            List<string> files = new List<string>();

            // EnumerateFiles matches the journal file name in PathZeitraum and every subfolder.
            // The literal is already lower-case, so ToLower does not change the pattern.
            files = Directory.EnumerateFiles(PathZeitraum, "buchungen_r.csv".ToLower(), SearchOption.AllDirectories).ToList();

            //Fibuverzeichnisse mit mehr als 1 Buchungen_R Datei sind zurückzuweisen, da dies ein Indiz ist, dass es sich um 
            //ein Periodenarchiv oder Zeitstrahl handelt.
            if (files.Count > 1)
            {
                // With more than one journal file, for example 3, the error dialog gets that count
                // and the name Abas2. The record then returns rejected, with an empty client
                // number and Result false.
                m.Error_AnzahlJahre_Result(files.Count, NameDerKlasse.Split('.').Last()).ToString();

                files.Clear();

                m.Mandantennummer = String.Empty;

                m.Result = false;
                mandantenstamm.Add(m);
                return mandantenstamm;

            }

            //im Index die Mandantennummer rausfinden.
            try
            {
                // Every index*.xml below the folder is read. All matches write the same fields of
                // m, so with several files or several DataSupplier elements the last one read
                // wins.
                foreach (var item in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
                {
                    FileInfo fileinfo = new FileInfo(item);

                    string indexDir = fileinfo.Directory.Name;

                    List<string> result = new List<string>();

                    XmlDocument doc = new XmlDocument();

                    doc.Load(fileinfo.FullName);

                    //hole mir jetzt alle Mandanten/DataSupplier
                    XmlNodeList nodeList = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                    for (int i = 0; i < nodeList.Count; i++)
                    {

                        // Removing every slash turns closing tags into opening ones; for example,
                        // <Name>Muster</Name> becomes <Name>Muster<Name>, which the split below
                        // relies on. Slashes inside the values are removed as well.
                        result.Add(nodeList[i].InnerXml.Replace("/", ""));
                    }

                    //jetzt die Mandanten aus der Liste holen!
                    for (int r = 0; r < result.Count; r++)
                    {
                        string[] ganze_hilfsmittel_ = new string[] { "<Name>", "<Location>", "<Comment>" };

                        // Splitting on the three tag texts leaves empty parts around each value.
                        // For <Name>A<Name><Location>B<Location><Comment>C<Comment> the array is
                        // "", "A", "", "B", "", "C", "". Index 1 is therefore the name and index 3
                        // the place, and an element with fewer parts throws into the catch below.
                        string[] result_arry = result[r].Split(ganze_hilfsmittel_, StringSplitOptions.None);

                        // The escaped ampersand entity is replaced by the word und before the name
                        // is stored.
                        string name1 = result_arry[1].Replace("&amp;", "und");
                        string ort = result_arry[3];

                        // The adviser number is fixed to 0, and the short name repeats the full
                        // name. PathOriginalFibu is the folder of the index file, not
                        // PathZeitraum.
                        m.Beraternummer = "0";
                        m.Name1 = name1;
                        m.Kurzbezeichnung = name1;
                        m.Ort = ort;

                        m.PathOriginalFibu = fileinfo.DirectoryName;
                        m.Provider = NameDerKlasse.Split('.').Last();

                        m.Result = true;
                    }
                }
            }
            catch (Exception e)
            {
                // A failure while finding or parsing the index files is only shown. The method
                // goes on with the account master, and m keeps whatever was set before the
                // failure.
                MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK,MessageBoxIcon.Information);
            }

    #region Bankkonten , Debitoren / Kreditoren Text und Konten; ApID, Id

    // Derives the control accounts and the digit counts of customer and supplier numbers from
    // kontenstamm_h.csv. Only the first file found is read. Without a file, lines stays empty and
    // Personen_Laengen receives three empty lists.
    try
    {
        //die Bankkontostruktur aus dem Kontenstamm ermitteln
        List<string> kontenstamm = new List<string>();

        List<string> lines = new List<string>();

        List<int> list_line_kunde_2 = new List<int>();
        List<int> list_line_lieferant_2 = new List<int>();
        List<int> list_line_auch_2 = new List<int>();

        kontenstamm = Directory.EnumerateFiles(PathZeitraum, "kontenstamm_h.csv".ToLower(), SearchOption.AllDirectories).ToList();

        if (kontenstamm.Count > 0)
        {
            // Field positions in kontenstamm_h.csv: 1 is the record type (konto, kunde or
            // lieferant), 2 is the number and 4 is the description that the searches below match.
            int suche_Bank = 4;
            int suche_Nummer = 2;

            string nr_bank = string.Empty;

            string nr_debitoren = string.Empty;
            string nr_kassa = string.Empty;
            string nr_sverlust = string.Empty;
            string nr_svgewinn = string.Empty;

            string nr_summe_bank = string.Empty;
            string nr_summe_kassa = string.Empty;

            lines = File.ReadAllLines(kontenstamm[0], encoding).ToList();

            for (int i = 0; i < lines.Count; i++)
            {
                // Because & evaluates both sides, every line, whatever its type, needs at least
                // five fields. A shorter line throws into the catch below and stops the rest of
                // this block. The first konto line whose description starts with bank wins.
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" & lines[i].Split(';').ElementAt(suche_Bank).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                {
                    nr_bank = lines[i].Split(';').ElementAt(suche_Nummer).Replace("\"", string.Empty);
                    // The Int64 round trip drops leading zeros, so "0001200" becomes "1200". A
                    // non-numeric number throws into the catch.
                    nr_bank = Convert.ToString(Convert.ToInt64(nr_bank));
                    break;
                }
            }

            for (int i = 0; i < lines.Count; i++)
            {
                // Same scan: the first konto line whose description starts with ford. aus lief. u.
                // leist. supplies nr_debitoren.
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" & lines[i].Split(';').ElementAt(suche_Bank).Replace("\"", string.Empty).ToLower().StartsWith("ford. aus lief. u. leist."))
                {
                    nr_debitoren = lines[i].Split(';').ElementAt(suche_Nummer).Replace("\"", string.Empty);
                    nr_debitoren = Convert.ToString(Convert.ToInt64(nr_debitoren));
                    break;
                }
            }

            for (int i = 0; i < lines.Count; i++)
            {
                // The first description starting with geldtransit supplies nr_summe_bank, which is
                // passed to SkrParameter right after nr_debitoren.
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" & lines[i].Split(';').ElementAt(suche_Bank).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                {
                    nr_summe_bank = lines[i].Split(';').ElementAt(suche_Nummer).Replace("\"", string.Empty);
                    nr_summe_bank = Convert.ToString(Convert.ToInt64(nr_summe_bank));
                    break;
                }
            }

            for (int i = 0; i < lines.Count; i++)
            {
                // The first description starting with kasse supplies nr_kassa.
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" & lines[i].Split(';').ElementAt(suche_Bank).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                {
                    nr_kassa = lines[i].Split(';').ElementAt(suche_Nummer).Replace("\"", string.Empty);
                    nr_kassa = Convert.ToString(Convert.ToInt64(nr_kassa));
                    break;
                }
            }

            for (int i = 0; i < lines.Count; i++)
            {
                // The first description starting with verb. aus lief. u. leist. supplies
                // nr_summe_kassa, the last argument of SkrParameter.
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "konto" & lines[i].Split(';').ElementAt(suche_Bank).Replace("\"", string.Empty).ToLower().StartsWith("verb. aus lief. u. leist."))
                {
                    nr_summe_kassa = lines[i].Split(';').ElementAt(suche_Nummer).Replace("\"", string.Empty);
                    nr_summe_kassa = Convert.ToString(Convert.ToInt64(nr_summe_kassa));
                    break;
                }
            }

            // nr_svgewinn and nr_sverlust are not assigned in this method and arrive as empty
            // strings. Any search above without a match also passes an empty string.
            m.SkrParameter(m, nr_bank, nr_debitoren, nr_summe_bank, nr_kassa, nr_svgewinn, nr_sverlust, nr_summe_kassa);

            // The general-ledger length is marked as derived only when a master file was found.
            m.Art_Laenge_Sachkonten = "ermittelt";
        }

        // Collects the digit count of each numeric customer and supplier number after leading
        // zeros are dropped, so "00010005" parses to 10005 and adds length 5. Non-numeric numbers
        // are skipped. list_line_auch_2 collects the lengths of both types.
        if (lines.Count > 0)
        {
            for (int i = 0; i < lines.Count; i++)
            {
                if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "kunde")
                {
                    string s = lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty);
                    if (Double.TryParse(s, out double zahl))
                    {
                        s = zahl.ToString();
                        list_line_kunde_2.Add(s.Length);
                        list_line_auch_2.Add(s.Length);
                    }
                }
                else if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "lieferant")
                {
                    string s = lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty);
                    if (Double.TryParse(s, out double zahl))
                    {
                        s = zahl.ToString();
                        list_line_lieferant_2.Add(s.Length);
                        list_line_auch_2.Add(s.Length);
                    }
                }
            }
        }
        // Personen_Laengen sets the person account lengths on m from the three lists. It runs even
        // when the lists are empty.
        m.Personen_Laengen(m, list_line_kunde_2, list_line_lieferant_2, list_line_auch_2);

        // If Result is false after this step, the record returns with an empty client number and
        // dtb_mandant2.csv is not read.
        if (m.Result == false)
        {
            m.Mandantennummer = String.Empty;

            mandantenstamm.Add(m);

            return mandantenstamm;
        }

        // Converting each value to Int64 and back drops leading zeros and whitespace. A
        // non-numeric value throws into the catch, which shows the error, and the lengths keep
        // their state from before.
        if (!string.IsNullOrEmpty(m.LaengePersonenkonten))
        {
            m.Laenge_Debitoren_Min = Convert.ToString(Convert.ToInt64(m.Laenge_Debitoren_Min));
            m.Laenge_Kreditoren_Min = Convert.ToString(Convert.ToInt64(m.Laenge_Kreditoren_Min));

            m.Laenge_Debitoren_Max = Convert.ToString(Convert.ToInt64(m.Laenge_Debitoren_Max));
            m.Laenge_Kreditoren_Max = Convert.ToString(Convert.ToInt64(m.Laenge_Kreditoren_Max));

            m.LaengePersonenkonten = Convert.ToString(Convert.ToInt64(m.LaengePersonenkonten));

            m.Art_Laenge_Personenkonten = "ermittelt";
        }
        list_line_auch_2.Clear();
        kontenstamm.Clear();
        lines.Clear();
    }
    catch (Exception ex)
    {
        // Errors here, such as a short line or a non-numeric account, show a warning. m keeps the
        // values set before the failure, and dtb_mandant2.csv is still read.
        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Warning);
    }

    #endregion

    #region Daten aus dtb_mandant2 holen 

    List<string> list = new List<string>();
    // Looks for the exact file name in any subfolder. When found, MandantenstammGespeichert fills
    // m from the list; otherwise m stays as built above.
    list = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();


    if (list.Count > 0)
    {
        m.MandantenstammGespeichert(m, list);
    }

    #endregion

}
// Reached on the normal path, and also when the recognition error dialog was not answered with OK.
mandantenstamm.Add(m);

        return mandantenstamm;
    }

    /// <summary>
    /// Reads one import folder into thirdPartyProvidersImport. Paths come from the file names below
    /// faktoren.Path_Import, and the AltSv accounts plus 99001 and 99002 go into the skip list of
    /// kontenrahmen_Alt. Customers, suppliers and general-ledger accounts are read before the
    /// journal, and the three balance files come last, because the balance readers take their
    /// labels from Dict_Beschriftungen.
    /// </summary>
    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
        #region Pfade ermitteln

        FileInfo fileinfo;

        string Kontenstamm = string.Empty;
        string Debitoren = string.Empty;
        string Kreditoren = string.Empty;
        string Buchungen = string.Empty;
        string Salden = string.Empty;
        string Debitoren_Salden = string.Empty;
        string Kreditoren_Salden = string.Empty;

        long faktor = 0;

        #region Pfade aus den CSV-Dateien ermitteln

        // Every .csv below the import folder is checked by its lower-cased name. If a name occurs
        // in several subfolders, the path of the last one enumerated is kept.
        foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
        {
            fileinfo = new FileInfo(item);

            string filename = fileinfo.Name.ToLower();

            if (filename.Equals("kontenstamm_h.csv"))
            {
                // One account master file serves customers, suppliers and general-ledger accounts.
                // The three readers filter it by record type, so each path is set only when its
                // area is checked.
                // Sachkonten
                if (faktoren.Chk_Sachkonten)
                    Kontenstamm = fileinfo.FullName;
                // Debitoren
                if (faktoren.Chk_Debitoren)
                    Debitoren = fileinfo.FullName;
                // Kreditoren
                if (faktoren.Chk_Kreditoren)
                    Kreditoren = fileinfo.FullName;
            }
            else if (filename.Equals("buchungen_r.csv"))
            {
                // The journal path is set only when bookings are checked. The three balance paths
                // below are set regardless of any check box, so balances and their SV bookings are
                // read whenever those files exist.
                if (faktoren.Chk_Buchungen)
                {
                    // Buchungen
                    Buchungen = fileinfo.FullName;
                }
            }
            else if (filename.Equals("kontoverkehrszahlen_h.csv"))
            {
                //Salden der Sachkonten
                Salden = fileinfo.FullName;
            }
            else if (filename.Equals("kundenverkehrzahlen_h.csv"))
            {
                //Salden der Debitoren
                Debitoren_Salden = fileinfo.FullName;
            }
            else if (filename.Equals("lieferantenverkehrzahlen_h.csv"))
            {
                //Salden der Kreditoren
                Kreditoren_Salden = fileinfo.FullName;
            }
        }

        // faktor scales the AltSv numbers to the length of the old accounts. It is 10 to the power
        // of (length minus 4), so length 6 gives 100 and 9000 becomes 900000. A length outside 4
        // to 15 leaves faktor at 0, so every scaled number becomes 0.
        faktor = 0;

        if (faktoren.Alt_Skr_Laenge_Sachkonten >= 4 && faktoren.Alt_Skr_Laenge_Sachkonten <= 15)
        {
            faktor = 1;

            for (long stelle = 4; stelle < faktoren.Alt_Skr_Laenge_Sachkonten; stelle++)
            {
                faktor *= 10;
            }
        }

        // Keys are the scaled numbers as strings, each with value 0. ContainsKey prevents a
        // duplicate-key exception when two AltSv accounts share a number or a number is already
        // listed. Buchungen_R and the balance readers later pass old account numbers to
        // SkipKonto_Check.
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren   * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren   * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2  * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2  * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren  * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren  * faktor), 0);
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * faktor))) kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * faktor), 0);
        
        
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99001")) kontenrahmen_Alt.dictSkipkonten.Add("99001", 0); //Scrollbuchung, älter 10.15
        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99002")) kontenrahmen_Alt.dictSkipkonten.Add("99002", 0); //Scrollbuchung, ab 10.15 >
    

        #endregion

        #endregion

        #region Stammdaten einlesen und aufbereiten

        #region Torderel spezifisch 

        // Customers, then suppliers, then general-ledger accounts. All three add labels to
        // Dict_Beschriftungen with the first entry per number winning, so a customer label beats
        // an account label for the same new number.
        if (!string.IsNullOrEmpty(Debitoren))
        {
            DebitorenStamm(Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(Kreditoren))
        {
            KreditorenStamm(Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if(!string.IsNullOrEmpty(Kontenstamm)) 
        { 
            SachkontenStamm(Kontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        #endregion

        #endregion
        #region Bewegungsdaten einlesen

        if (!string.IsNullOrEmpty(Buchungen))
        {
            Buchungen_R(Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            // If Abbruch is set while the journal is read, the import stops before any balances
            // are read.
            if(faktoren.Abbruch == true) return;
        }

        #endregion

        #region Salden zum Jahresende (Saldenlisten)    

        // Balances come last so that Dict_Beschriftungen is complete. A balance whose new account
        // has no label gets an empty one.
        if (!string.IsNullOrEmpty(Salden))
        {
            Salden_Sachkonten(Salden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(Debitoren_Salden))
        {
            Salden_Debitoren(Debitoren_Salden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        if (!string.IsNullOrEmpty(Kreditoren_Salden))
        {
            Salden_Kreditoren(Kreditoren_Salden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }

        #endregion

    }

    #region Stammdaten

    /// <summary>
    /// Reads the customer rows (type kunde) of the account master into ListeStammDebitoren. The old
    /// number is normalised, prefixed, converted to the new chart, multiplied and range-checked, in
    /// that order, and each step can drop the row. Rows of other types are passed over without a
    /// message.
    /// </summary>
    private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        // Fields used: 1 type, 2 number, 3 short name, 4 name. lineError counts every entry of
        // Lines and numbers the line in the error dialog.
        List<string[]> Lines = Faktoren.PrepareData(path, new string[]{ ";"}, encoding);

        int lineError = 0;

        foreach (var line in Lines)
        {
            lineError++;

            Personenkonto result = new Personenkonto();
            try
            {
                result.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                result.MANDANT = faktoren.Mandant_Nummer_Neu;

                if (line[1].Replace("\"", "").ToLower().Equals("kunde"))
                {
                    result.AltKonto = line[2].Replace("\"", "");

                    // A numeric number loses its leading zeros, so "000234" becomes "234". Other
                    // text is kept as it is.
                    if (double.TryParse(result.AltKonto, out double zahl))
                    {
                        result.AltKonto = zahl.ToString();
                    }

                    // With prefixing on, Praefix_Debitor goes in front of the normalised number,
                    // so prefix 1 and 234 give 1234. Dict_Verdichtung is later looked up with this
                    // prefixed number.
                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        result.AltKonto = faktoren.Praefix_Debitor + result.AltKonto;
                    }

                    result.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(result.AltKonto, faktoren.KrWechselAktiv);

                    // If the converted number is not numeric, the row goes to the static hint list
                    // as rejected when no chart change is active. When a chart change is active,
                    // the row is dropped without a note.
                    if(!double.TryParse(result.KONTO, out zahl) )
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            result.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(result);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }

                    // A multiplier above 1 adds digits before the range check, so 1234 times 10
                    // gives 12340.
                    if(faktoren.Multiplikator_Personenkonten > 1) 
                    { result.KONTO = Convert.ToString(Convert.ToInt64(result.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // Checks the new number against the customer range. OK in the dialog records
                    // the row as a hint and continues. Any other answer ends the reader at once,
                    // so the sort below does not run.
                    if (Convert.ToInt64(result.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(result.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (result.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(result);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // Trailing blanks are trimmed, and an empty name falls back to the short name.
                    result.KURZBEZ = line[3].Replace("\"", "").TrimEnd();

                    result.BEZEICHNUNG = line[4].Replace("\"", "").TrimEnd(); ;
                    if (string.IsNullOrEmpty(result.BEZEICHNUNG)) result.BEZEICHNUNG = result.KURZBEZ;

                    string verdichtkonto = string.Empty;

                    // The collective account, if any, is looked up by the old number. It is
                    // converted with the chart converter and handed to VerdichtungskontoErweitern
                    // as an Int64, so a non-numeric result throws into the catch.
                    if (Dict_Verdichtung.ContainsKey(result.AltKonto))
                    {
                        verdichtkonto = Dict_Verdichtung[result.AltKonto];
                    }

                    result.VERDICHTKONTO = verdichtkonto;

                    if (!string.IsNullOrEmpty(result.VERDICHTKONTO))
                    {
                        result.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(result.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        result.VerdichtungskontoErweitern(Convert.ToInt64(result.VERDICHTKONTO), faktoren);
                    }

                    result.TypKonto = "D";

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(result);

                    // The first label for a new number wins. A later row with the same KONTO is
                    // still added to the list but adds no label.
                    if (!Dict_Beschriftungen.ContainsKey(result.KONTO))
                    { Dict_Beschriftungen.Add(result.KONTO, result.KURZBEZ); }
                }
            }
            catch (Exception e1)
            {
                // ErrorResult shows the failure with its line number. OK skips the line; any other
                // answer ends the reader without sorting.
                if (result.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();

        try
        {
            // Sorts numerically, so 900 comes before 1200. If any KONTO is not an Int64, the
            // exception is swallowed and the list stays in read order.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        catch (Exception)
        { }
    }

    /// <summary>
    /// Same steps as DebitorenStamm for rows of type lieferant. It uses Praefix_Kreditor, the
    /// supplier range and type K, and writes into ListeStammKreditoren.
    /// </summary>
    private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> Lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

        int lineError = 0;

        foreach (var line in Lines)
        {
            lineError++;

            Personenkonto result = new Personenkonto();
            try
            {
                result.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                result.MANDANT = faktoren.Mandant_Nummer_Neu;

                if (line[1].Replace("\"", "").ToLower().Equals("lieferant"))
                {
                    result.AltKonto = line[2].Replace("\"", "");

                    if (double.TryParse(result.AltKonto, out double zahl))
                    {
                        result.AltKonto = zahl.ToString();
                    }

                    if (faktoren.Praefix_Personen_Voranstellen)
                    {
                        result.AltKonto = faktoren.Praefix_Kreditor + result.AltKonto;
                    }

                    result.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(result.AltKonto, faktoren.KrWechselAktiv);

                    if (!double.TryParse(result.KONTO, out zahl))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            result.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(result);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    { result.KONTO = Convert.ToString(Convert.ToInt64(result.KONTO) * faktoren.Multiplikator_Personenkonten); }

                    // An out-of-range supplier number is handled as in DebitorenStamm: OK records
                    // a hint and continues, and any other answer stops the reader.
                    if (Convert.ToInt64(result.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(result.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (result.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(result);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    result.KURZBEZ = line[3].Replace("\"", "").TrimEnd();

                    result.BEZEICHNUNG = line[4].Replace("\"", "").TrimEnd(); ;
                    if (string.IsNullOrEmpty(result.BEZEICHNUNG)) result.BEZEICHNUNG = result.KURZBEZ;

                    string verdichtkonto = string.Empty;

                    if (Dict_Verdichtung.ContainsKey(result.AltKonto))
                    {
                        verdichtkonto = Dict_Verdichtung[result.AltKonto];
                    }

                    result.VERDICHTKONTO = verdichtkonto;

                    if (!string.IsNullOrEmpty(result.VERDICHTKONTO))
                    {
                        result.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(result.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        result.VerdichtungskontoErweitern(Convert.ToInt64(result.VERDICHTKONTO), faktoren);
                    }

                    result.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(result);

                    if (!Dict_Beschriftungen.ContainsKey(result.KONTO))
                    { Dict_Beschriftungen.Add(result.KONTO, result.KURZBEZ); }
                }
            }
            catch (Exception e1)
            {
                if (result.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();

        try
        {
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        catch (Exception)
        { }
    }

    /// <summary>
    /// Reads the konto rows into a local list and splits dotted numbers into main account and
    /// subaccount. It then keeps one row per main account, appends the results to
    /// ListeStammSachkonten and ListeStammUnterkonten, and sorts both lists.
    /// </summary>
    private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<Sachkonto> ListeStammSachkonten = new List<Sachkonto>();
        
        List<string[]> Lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

        int lineError = 0;

        foreach (var line in Lines)
        {
            lineError++;

            Sachkonto saldoResult = new Sachkonto();
            Unterkonto uResult = new Unterkonto();
            try
            {
                saldoResult.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                saldoResult.MANDANT = faktoren.Mandant_Nummer_Neu;

                // Only konto rows are read here; kunde and lieferant rows belong to the two person
                // readers.
                if (line[1].Replace("\"", "").ToLower().Equals("konto"))
                {
                    saldoResult.AltKonto = line[2].Replace("\"", "");

                    if (Double.TryParse(saldoResult.AltKonto, out double zahl))
                    {
                        saldoResult.AltKonto = zahl.ToString();
                    }

                    // Both name and short name come from field 4, the description.
                    saldoResult.BEZEICHNUNG = line[4].Replace("\"", "").TrimEnd();
                    saldoResult.KURZBEZ = line[4].Replace("\"", "").TrimEnd();

                    saldoResult.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldoResult.AltKonto, faktoren.KrWechselAktiv);

                    // A dot in the converted number marks a subaccount. For "4400.1", KONTO keeps
                    // 4400, and subaccount 1 is built under it with the new client number, the
                    // fiscal-year start and the description.
                    string[] arry = saldoResult.KONTO.Split('.');

                    if (arry.Length > 1)
                    {
                        saldoResult.KONTO = arry[0];

                        uResult.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, arry[1],saldoResult.BEZEICHNUNG, arry[0]);

                        //wenn es ein Unterkonto ist werden Bezeichnung und Kurzbezeichnung nicht mit gesetzt
                        saldoResult.KURZBEZ = "";
                        saldoResult.BEZEICHNUNG = "";
                    }

                    // Numeric numbers go through Sachkonto_Nummern_Erweitern. Others go to the
                    // static hint list as rejected when no chart change is active, and are skipped
                    // either way, so their subaccount is not added either.
                    if (double.TryParse(saldoResult.KONTO, out zahl))
                    {
                        saldoResult.Sachkonto_Nummern_Erweitern(saldoResult, faktoren);
                    }
                    else
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            saldoResult.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(saldoResult);
                        }
                        continue;
                    }

                    // The comparison runs after Sachkonto_Nummern_Erweitern, so it tests the
                    // extended new number.
                    if(saldoResult.KONTO == "90800") 
                    { 
                        //dieses gesondert bearbeiten
                        saldoResult.KONTENART = "0";
                        saldoResult.SATZART = "KA";
                    }                     

                    saldoResult.TypKonto = "S";

                    ListeStammSachkonten.Add(saldoResult);

                    if (!Dict_Beschriftungen.ContainsKey(saldoResult.KONTO))
                    { Dict_Beschriftungen.Add(saldoResult.KONTO, saldoResult.KURZBEZ); }

                    // Only a subaccount whose SATZARTUKTO is UK is added. For plain accounts
                    // UnterkontoSachkontoErmitteln is not called.
                    if (uResult.SATZARTUKTO == "UK")
                    { thirdPartyProvidersImport.ListeStammUnterkonten.Add(uResult); }                    
                }
            }
            catch (Exception e2)
            {
                if (saldoResult.ErrorResult(e2, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();

        // Keeps the first row per KONTO. With 4400 followed by 4400.1, the row with its
        // description stays; if 4400.1 came first, the kept row has blank names. Rows already in
        // the target list are not compared.
        foreach (var group in ListeStammSachkonten.GroupBy(k => k.KONTO))
        {
            thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First<Sachkonto>());
        }
        ListeStammSachkonten.Clear();

        try
        {
            // General-ledger accounts are sorted numerically, and subaccounts by main account and
            // then subaccount number. A non-numeric key shows a warning and leaves the failing
            // list unsorted.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

        }
        catch (Exception exc) { MessageBox.Show(exc.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning); }
    }

    #endregion

    #region Bewegungsdaten

    /// <summary>
    /// Turns each journal line into a booking against the clearing account. Fields used: 31 account
    /// type, 32 old account, 10 month, 15 voucher date, 17 voucher number, 3 text, 38 free field,
    /// 34 debit, and 48 or 47 credit. Summary lines, skipped accounts and lines with a net amount
    /// of 0 are dropped.
    /// </summary>
    private void Buchungen_R(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {      
        // Amounts are parsed with en-US rules, so the dot is the decimal separator and "1234.50"
        // reads as 1234.5.
        System.Globalization.CultureInfo ci = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

        List<string[]> Lines = Faktoren.PrepareData(path, new string[] {";"}, encoding);

        int lineError = 0;

        foreach (var line in Lines)
        {
            lineError++;

            Buchung buchung = new Buchung();
            Unterkonto uResult = new Unterkonto();

            try
            {
                //umschaltung um die Zeilen  mit SN1 bzw. den ersten Summensatz zu beseitigen.
                if (line[0].Replace("\"", "").ToLower().StartsWith("sn1")) continue;

                buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                // Field 31 is copied as TypKonto before Ermitteln_Konto runs on this booking.
                buchung.TypKonto = line[31].Replace("\"", "");                 

                buchung.AltKonto = line[32].Replace("\"", "");
                if (double.TryParse(buchung.AltKonto, out double zahl))
                {
                    buchung.AltKonto = zahl.ToString();
                }  

                // Ermitteln_Konto returns the new account and also receives uResult. A booking
                // flagged Abgelehnt after the call goes to the static hint list.
                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uResult).ToString();
                if (buchung.Abgelehnt == true)
                {
                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                    continue;
                }

                bool skip = false;

                if (double.TryParse(buchung.AltKonto, out zahl))
                {
                    // The skip check gets the old number in Int64 digit form, matching the way
                    // DatenEinlesen writes keys such as 99001. A numeric old number with a
                    // fraction fails the Int64 conversion and lands in the catch.
                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                }
                else
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                }
                    
                if (skip == true) continue;

                // faktoren.BuchungsMonat turns the fiscal-year month into a date. The calendar
                // month and year are parsed back from its short date string, so both steps use the
                // current culture.
                buchung.WjMonat = Convert.ToInt32(line[10].Replace("\"", String.Empty));
                buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();
                buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();

                buchung.BELEGNR = line[17].Replace("\"", "");
                buchung.BELEGDATUM = line[15].Replace("\"", "");
                // The voucher date is checked against the booking date. Convert.ToDateTime parses
                // field 15 with the current culture, and a failure throws into the catch.
                buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                buchung.BU_FREIESFELD3 = line[38].Replace("\"", string.Empty).TrimEnd();

                buchung.BUCHUNGSTEXT = line[3].Replace("\"", "");

                // A minus sign anywhere in the text makes the value negative, so both "-12.50" and
                // a trailing "12.50-" give -12.5.
                string betrag1 = line[34].Replace("\"", "");

                if (betrag1.Contains("-"))
                {
                    buchung.BetragSoll = Convert.ToDouble(betrag1.Replace("-", string.Empty), ci) * (-1);
                }
                else
                {
                    buchung.BetragSoll = Convert.ToDouble(betrag1, ci);
                }

                string betrag2 = string.Empty;

                // Lines with 50 fields carry the credit amount in field 48; all other lines carry
                // it in field 47.
                if(line.Count() == 50)
                {
                    betrag2 = line[48].Replace("\"", "");
                }
                else
                {
                    betrag2 = line[47].Replace("\"", "");
                }
                

                if (betrag2.Contains("-"))
                {
                    buchung.BetragHaben = Convert.ToDouble(betrag2.Replace("-", string.Empty), ci) * (-1);
                }
                else
                {
                    buchung.BetragHaben = Convert.ToDouble(betrag2, ci);
                }

                // The net amount is debit minus credit, rounded to cents: debit 100 and credit
                // 30.55 give 69.45.
                buchung.BETRAG = Math.Round((buchung.BetragSoll - buchung.BetragHaben), 2);

                // A line whose debit equals its credit, such as 50 and 50, nets to 0 and is not
                // stored.
                if (buchung.BETRAG == 0) continue;

                buchung.BUCHUNGSSL = "4";

                // Every booking gets key 4 and the new clearing account as contra account, so the
                // whole journal is posted against that single account.
                buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                thirdPartyProvidersImport.ListeBuchung.Add(buchung);

            }  
            catch (Exception e1)
            {
                // OK in the error dialog skips the line. Any other answer ends the reader, and
                // bookings already added stay in ListeBuchung.
                if (buchung.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();
    }

    #endregion

    #region Verkehrszahlen
    
    /// <summary>
    /// Reads general-ledger year-end balances: old account from field 3, opening balance from field
    /// 11 and closing balance from field 10. The year's movement is closing minus opening, split
    /// into debit or credit. Each row becomes a Saldo on ListeSaldenSachkonten. With a non-zero
    /// opening balance and Aufbereitung_Buchungssatz 0, it also becomes an SV booking against
    /// Neu_Skr_Sv_Sach.
    /// </summary>
    private void Salden_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");

        List<string[]> Lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

        int lineError = 0;

        foreach (var line in Lines.Skip(1))
        {
            lineError++;

            Sachkonto saldoResult = new Sachkonto();
            Saldo saldoResultError = new Saldo();
            Unterkonto uResult = new Unterkonto();

            try
            {
                saldoResultError.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldoResultError.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                saldoResultError.MANDANT = faktoren.Mandant_Nummer_Neu;

                // Leading blanks are trimmed, and numeric numbers lose their leading zeros.
                saldoResultError.AltKonto = line[3].Replace("\"", "").TrimStart();
                if (Double.TryParse(saldoResultError.AltKonto, out double zahl))
                {
                    saldoResultError.AltKonto = zahl.ToString();
                }
                
                // The chart converter gets the old number as Int64 text, so a non-integer old
                // number throws into the catch. A dotted result keeps only the main account.
                saldoResultError.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldoResultError.AltKonto).ToString(), faktoren.KrWechselAktiv);

                string[] arry = saldoResultError.KONTO.Split('.');

                if (arry.Length > 1)
                {
                    saldoResultError.KONTO = arry[0];
                }
                                                          
                bool skip = false;

                if (Double.TryParse(saldoResultError.AltKonto, out zahl))
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldoResultError.AltKonto).ToString());
                }
                else
                {
                    skip = kontenrahmen_Alt.SkipKonto_Check(saldoResultError.AltKonto);
                }
                  
                if (skip == true) continue;

                // Here only a leading minus, after leading blanks are trimmed, marks a negative
                // value.
                string saldoStrAnfang = line[11].Replace("\"", "").TrimStart();

                if (saldoStrAnfang.StartsWith("-"))
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang.Replace("-", string.Empty), ci) * (-1);
                }
                else
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang, ci);
                }

                // A negative opening balance is stored in EbHaben as a positive amount; anything
                // else, zero included, goes to EbSoll.
                if (saldoResultError.EbSaldo < 0)
                {
                    saldoResultError.EbHaben = saldoResultError.EbSaldo * (-1);
                }
                else
                {
                    saldoResultError.EbSoll = saldoResultError.EbSaldo;
                }

                // Field 10 holds the closing balance under the same sign rule. A negative value
                // goes to saldoHaben as a positive amount.
                string saldoStrKum = line[10].Replace("\"", "").TrimStart();

                double saldoSoll = 0.00;
                double saldoHaben = 0.00;
                double saldoJK = 0.00;

                if (saldoStrKum.StartsWith("-"))
                {
                    saldoHaben = Convert.ToDouble(saldoStrKum.Replace("-", string.Empty), ci);
                }
                else
                {
                    saldoSoll = Convert.ToDouble(saldoStrKum, ci);
                }

                // Movement is closing minus opening. Opening 1000 and closing 1500 give 500 in
                // JvkzSoll. Closing -200 gives -1200, stored as 1200 in JvkZHaben.
                saldoJK = Math.Round((Convert.ToDouble(saldoSoll - saldoHaben - saldoResultError.EbSaldo)), 2);

                if (saldoJK < 0)
                {
                    saldoResultError.JvkZHaben = saldoJK * (-1);
                }
                else
                {
                    saldoResultError.JvkzSoll = saldoJK;
                }

                // JahrBewegung restores the signed movement, and SaldoLetzterMonat gets the same
                // debit and credit.
                saldoResultError.JahrBewegung = Math.Round(saldoResultError.JvkzSoll - saldoResultError.JvkZHaben, 2);
                saldoResultError.SaldoLetzterMonat(saldoResultError.JvkzSoll, saldoResultError.JvkZHaben, faktoren);

                // EndSaldo reproduces the closing balance: 1000 + 500 - 0 = 1500.
                saldoResultError.EndSaldo = Math.Round((saldoResultError.EbSaldo + saldoResultError.JvkzSoll - saldoResultError.JvkZHaben), 2);

                string beschriftung = string.Empty;

                // The label is looked up by the new account number, so it relies on
                // SachkontenStamm having run first.
                if (Dict_Beschriftungen.ContainsKey(saldoResultError.KONTO))
                {
                    beschriftung = Dict_Beschriftungen[saldoResultError.KONTO];
                }

                saldoResultError.BEZEICHNUNG = beschriftung;

                thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldoResultError);

                // A non-zero opening balance becomes a booking at the fiscal-year start, in month
                // 1, with voucher SV, key 7 and the signed opening balance as amount. A zero
                // opening balance produces no booking.
                if (saldoResultError.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                {
                    Buchung buchung = new Buchung();

                    buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    buchung.WjMonat = 1;
                    buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();
                    buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = saldoResultError.AltKonto;
                    buchung.KONTO = saldoResultError.KONTO;

                    skip = false;

                    if (Double.TryParse(buchung.AltKonto, out zahl))
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(saldoResultError.AltKonto);
                    }

                    if (skip == true) continue;

                    buchung.BELEGNR = "SV";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    buchung.BUCHUNGSSL = "7";
                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                    buchung.BETRAG = saldoResultError.EbSaldo;
                    buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }

            }  
            catch (Exception e1)
            {
                // OK skips the faulty line. Any other answer ends the reader before the sort.
                if (saldoResultError.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();                  

        // Sorted by the new account number as an Int64, so 900 comes before 1200.
        thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

    /// <summary>
    /// Same balance logic as Salden_Sachkonten, for customer accounts. The old number gets
    /// Praefix_Debitor when prefixing is on, the multiplier is applied, and there is no dot split.
    /// No skip check filters the Saldo row, and the SV booking goes against Neu_Skr_Sv_Deb into
    /// ListeSaldenDebitoren and ListeBuchung.
    /// </summary>
    private void Salden_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");

        List<string[]> Lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

        int lineError = 0;

        foreach (var line in Lines.Skip(1))
        {
            lineError++;

            Sachkonto saldoResult = new Sachkonto();
            Saldo saldoResultError = new Saldo();
            Unterkonto uResult = new Unterkonto();

            try
            {
                saldoResultError.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldoResultError.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                saldoResultError.MANDANT = faktoren.Mandant_Nummer_Neu;

                saldoResultError.AltKonto = line[3].Replace("\"", "").TrimStart();
                if (Double.TryParse(saldoResultError.AltKonto, out double zahl))
                {
                    saldoResultError.AltKonto = zahl.ToString();
                }

                if (faktoren.Praefix_Personen_Voranstellen)
                {
                    saldoResultError.AltKonto = faktoren.Praefix_Debitor + saldoResultError.AltKonto;
                }

                // The prefixed number is converted with the chart converter, not the person
                // account converter used by DebitorenStamm. A value that is not an integer throws
                // into the catch.
                saldoResultError.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldoResultError.AltKonto).ToString(), faktoren.KrWechselAktiv);

                // Uses the same multiplier as DebitorenStamm, so the balance finds the label
                // stored under the same new number; for example, 1234 times 10 gives 12340.
                if (faktoren.Multiplikator_Personenkonten > 1)
                {
                    saldoResultError.KONTO = Convert.ToString(Convert.ToInt64(saldoResultError.KONTO) * faktoren.Multiplikator_Personenkonten);
                }
                
                string saldoStrAnfang = line[11].Replace("\"", "").TrimStart();

                if (saldoStrAnfang.StartsWith("-"))
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang.Replace("-", string.Empty), ci) * (-1);
                }
                else
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang, ci);
                }

                if (saldoResultError.EbSaldo < 0)
                {
                    saldoResultError.EbHaben = saldoResultError.EbSaldo * (-1);
                }
                else
                {
                    saldoResultError.EbSoll = saldoResultError.EbSaldo;
                }

                string saldoStrKum = line[10].Replace("\"", "").TrimStart();

                double saldoSoll = 0.00;
                double saldoHaben = 0.00;
                double saldoJK = 0.00;

                if (saldoStrKum.StartsWith("-"))
                {
                    saldoHaben = Convert.ToDouble(saldoStrKum.Replace("-", string.Empty), ci);
                }
                else
                {
                    saldoSoll = Convert.ToDouble(saldoStrKum, ci);
                }

                saldoJK = Math.Round((Convert.ToDouble(saldoSoll - saldoHaben - saldoResultError.EbSaldo)), 2);

                if (saldoJK < 0)
                {
                    saldoResultError.JvkZHaben = saldoJK * (-1);
                }
                else
                {
                    saldoResultError.JvkzSoll = saldoJK;
                }

                saldoResultError.JahrBewegung = Math.Round(saldoResultError.JvkzSoll - saldoResultError.JvkZHaben, 2);
                saldoResultError.SaldoLetzterMonat(saldoResultError.JvkzSoll, saldoResultError.JvkZHaben, faktoren);

                saldoResultError.EndSaldo = Math.Round((saldoResultError.EbSaldo + saldoResultError.JvkzSoll - saldoResultError.JvkZHaben), 2);

                string beschriftung = string.Empty;

                // The label comes from DebitorenStamm through Dict_Beschriftungen. If the customer
                // master was not read, it stays empty.
                if (Dict_Beschriftungen.ContainsKey(saldoResultError.KONTO))
                {
                    beschriftung = Dict_Beschriftungen[saldoResultError.KONTO];
                }

                saldoResultError.BEZEICHNUNG = beschriftung;

                thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldoResultError);

                if (saldoResultError.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                {
                    Buchung buchung = new Buchung();

                    buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    buchung.WjMonat = 1;
                    buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();
                    buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = saldoResultError.AltKonto;
                    buchung.KONTO = saldoResultError.KONTO;

                    bool skip = false;

                    if (Double.TryParse(buchung.AltKonto, out zahl))
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(saldoResultError.AltKonto);
                    }

                    // An account on the skip list keeps its Saldo row but gets no SV booking.
                    if (skip == true) continue;

                    buchung.BELEGNR = "SV";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    buchung.BUCHUNGSSL = "7";
                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                    buchung.BETRAG = saldoResultError.EbSaldo;
                    buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }

            }  
            catch (Exception e1)
            {
                if (saldoResultError.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();

        // Sorted by the new customer number as an Int64.
        thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

    /// <summary>
    /// Same as Salden_Debitoren, for suppliers. It uses Praefix_Kreditor, the multiplier and the
    /// labels stored by KreditorenStamm, writes rows into ListeSaldenKreditoren, and posts SV
    /// bookings against Neu_Skr_Sv_Kred.
    /// </summary>
    private void Salden_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        CultureInfo ci = CultureInfo.CreateSpecificCulture("en-US");
              
        List<string[]> Lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

        int lineError = 0;

        foreach (var line in Lines.Skip(1))
        {
            lineError++;

            Sachkonto saldoResult = new Sachkonto();
            Saldo saldoResultError = new Saldo();
            Unterkonto uResult = new Unterkonto();

            try
            {
                saldoResultError.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldoResultError.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                saldoResultError.MANDANT = faktoren.Mandant_Nummer_Neu;

                saldoResultError.AltKonto = line[3].Replace("\"", "").TrimStart();
                if (Double.TryParse(saldoResultError.AltKonto, out double zahl))
                {
                    saldoResultError.AltKonto = zahl.ToString();
                }

                // With prefixing on, Praefix_Kreditor goes in front of the normalised number, so
                // prefix 7 and 55 give 755.
                if (faktoren.Praefix_Personen_Voranstellen)
                {
                    saldoResultError.AltKonto = faktoren.Praefix_Kreditor + saldoResultError.AltKonto;
                }

                saldoResultError.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldoResultError.AltKonto).ToString(), faktoren.KrWechselAktiv);

                if (faktoren.Multiplikator_Personenkonten > 1)
                {
                    saldoResultError.KONTO = Convert.ToString(Convert.ToInt64(saldoResultError.KONTO) * faktoren.Multiplikator_Personenkonten);
                }

                string saldoStrAnfang = line[11].Replace("\"", "").TrimStart();

                if (saldoStrAnfang.StartsWith("-"))
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang.Replace("-", string.Empty), ci) * (-1);
                }
                else
                {
                    saldoResultError.EbSaldo = Convert.ToDouble(saldoStrAnfang, ci);
                }

                if (saldoResultError.EbSaldo < 0)
                {
                    saldoResultError.EbHaben = saldoResultError.EbSaldo * (-1);
                }
                else
                {
                    saldoResultError.EbSoll = saldoResultError.EbSaldo;
                }

                string saldoStrKum = line[10].Replace("\"", "").TrimStart();

                double saldoSoll = 0.00;
                double saldoHaben = 0.00;
                double saldoJK = 0.00;

                if (saldoStrKum.StartsWith("-"))
                {
                    saldoHaben = Convert.ToDouble(saldoStrKum.Replace("-", string.Empty), ci);
                }
                else
                {
                    saldoSoll = Convert.ToDouble(saldoStrKum, ci);
                }

                saldoJK = Math.Round((Convert.ToDouble(saldoSoll - saldoHaben - saldoResultError.EbSaldo)), 2);

                if (saldoJK < 0)
                {
                    saldoResultError.JvkZHaben = saldoJK * (-1);
                }
                else
                {
                    saldoResultError.JvkzSoll = saldoJK;
                }

                saldoResultError.JahrBewegung = Math.Round(saldoResultError.JvkzSoll - saldoResultError.JvkZHaben, 2);
                saldoResultError.SaldoLetzterMonat(saldoResultError.JvkzSoll, saldoResultError.JvkZHaben, faktoren);

                saldoResultError.EndSaldo = Math.Round((saldoResultError.EbSaldo + saldoResultError.JvkzSoll - saldoResultError.JvkZHaben), 2);

                string beschriftung = string.Empty;

                if (Dict_Beschriftungen.ContainsKey(saldoResultError.KONTO))
                {
                    beschriftung = Dict_Beschriftungen[saldoResultError.KONTO];
                }

                saldoResultError.BEZEICHNUNG = beschriftung;

                thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldoResultError);

                if (saldoResultError.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                {
                    Buchung buchung = new Buchung();

                    buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    buchung.WjMonat = 1;
                    buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();
                    buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    buchung.AltKonto = saldoResultError.AltKonto;
                    buchung.KONTO = saldoResultError.KONTO;

                    bool skip = false;

                    if (Double.TryParse(buchung.AltKonto, out zahl))
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        skip = kontenrahmen_Alt.SkipKonto_Check(saldoResultError.AltKonto);
                    }
                    
                    // A skipped supplier account keeps its Saldo row but gets no SV booking.
                    if (skip == true) continue;

                    buchung.BELEGNR = "SV";
                    buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    buchung.BUCHUNGSSL = "7";
                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                    buchung.BETRAG = saldoResultError.EbSaldo;
                    buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }

            }  
            catch (Exception e1)
            {
                if (saldoResultError.ErrorResult(e1, lineError).ToString() == "OK") continue;
                else return;
            }
        }
        Lines.Clear();

        // Sorted by the new supplier number as an Int64.
        thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

    #endregion

}
}
