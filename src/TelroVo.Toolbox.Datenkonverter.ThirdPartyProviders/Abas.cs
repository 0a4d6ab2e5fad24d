/*
 * Detects a semicolon-separated bookkeeping export with its index XML and reads it into the
 * caller's import container: client master data, customer, supplier and ledger accounts,
 * sub-accounts, postings and three balance lists. CanConvert decides from file names alone whether
 * the export fits. MandantenstammAusWirtschaftsjahr derives client data, standard account numbers
 * and person-account lengths. DatenEinlesen then locates each file and runs the readers in a fixed
 * order. The master readers fill a per-instance label dictionary that the balance readers look up
 * later, so masters must be read first. Postings go against the clearing account, and every
 * nonzero opening balance becomes an extra posting against an opening-balance account.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
  /// <summary>
  /// Most members are fixed read-only values that preset the caller's conversion options. The two
  /// dictionaries are the only state shared between the reading methods, and nothing in this class
  /// ever clears them. Labels from an earlier DatenEinlesen call on the same instance therefore
  /// stay in place and win over new ones for the same account number.
  /// </summary>
  public class Abas : IThirdPartyProvider
  {
    /// <summary>
    /// Fixed value. Every posting built by Buchungen_R takes faktoren.Neu_Skr_VerrechnungsKonto as
    /// its counter account.
    /// </summary>
    public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
    public bool Automatically { get; set; }
    /// <summary>
    /// Windows-1252 code page, used for every CSV read through Faktoren.PrepareData and for the
    /// account scan. The index XML is loaded by XmlDocument, which handles its own encoding.
    /// </summary>
    public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    /// <summary>
    /// Looked up by old account number in the customer and supplier readers. A number without an
    /// entry leaves the account with an empty summary account and skips the conversion.
    /// </summary>
    Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
    /// <summary>
    /// Maps a converted account number to its short label. The three master readers fill it, and
    /// only the first label per number is kept because duplicates are skipped. The three balance
    /// readers read it, and a balance whose account was not in the master gets an empty label.
    /// </summary>
    Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

    public bool cbx_Aufbereitung_Enabled { get; set; }
    public bool Buchungskreisverwaltung { get; set; }
    /// <summary>
    /// Fixed switches handed to the caller. They set which data areas are offered, which are
    /// preselected, and how person-account prefixes are applied.
    /// </summary>
    public bool Controlling_Verwaltung { get { return false; } }
    public bool Steuerschluessel_Verwaltung { get { return false; } }        // "Steuerschlüssel-Verwaltung"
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
    public bool chk_SaldenListen_Enabled { get { return true; } }
    public bool chk_SaldenListen_Checked { get { return true; } }
    public bool Dokumente_Aufbereiten { get { return false; } }
    public bool FreieFelder { get { return true; } }
    public bool skipKonten_Standard { get { return true; } }
    public bool Praefix_Freischalten { get { return true; } }
    public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
    public bool Praefix_Chk_Voranstellen_Checked { get { return true; } }
    public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
    public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } }
    /// <summary>
    /// Prefix digits for customer and supplier numbers. Buchungen_R puts the configured prefix in
    /// front by account type.
    /// </summary>
    public int Praefix_Txt_Debitoren_Value { get { return 1; } }
    public int Praefix_Txt_Kreditoren_Value { get { return 7; } }
    /// <summary>
    /// Uses object.ToString, which gives the full type name. Callers split it on '.' and take the
    /// last part to get the bare class name.
    /// </summary>
    public string NameDerKlasse { get { return this.ToString(); } }

    #region Konvertierung

    #region " 1. Prüfen ob passende Dateien für Konvertierung vorhanden "
    /// <summary>
    /// Returns true only when the paths include all four required files. Matching uses the
    /// lowercase file name alone: postings, account master, ledger balances, and any file whose
    /// name contains "index". Customer and supplier balance files are optional here. Extra or
    /// repeated paths change nothing, and an empty sequence gives false.
    /// </summary>
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
      string Datei_A = "buchungen_r.csv";
      string Datei_B = "kontenstamm_h.csv";
      string Datei_C = "sachkontensalden_r.csv";
      string Datei_D = "index";
      bool Vorhanden_Buchungen = false;
      bool Vorhanden_Konten_Debitoren = false;
      bool Vorhanden_Saldenlisten = false;
      bool Vorhanden_IndexXml = false;

      foreach (var item in FremdanbieterInfos)
      { // 1.1 Wird für jede gefundene Datei am Pfad verglichen.
        FileInfo file = new FileInfo(item);

        if (file.Name.ToLower().Equals(Datei_A))
        {
          Vorhanden_Buchungen = true;
        }
        if (file.Name.ToLower().Equals(Datei_B))
        {
          Vorhanden_Konten_Debitoren = true;
        }
        if (file.Name.ToLower().Equals(Datei_C))
        {
          Vorhanden_Saldenlisten = true;
        }
        // Substring match, so any file name containing the word counts, whatever its extension.
        if (file.Name.ToLower().Contains(Datei_D))
        {
          Vorhanden_IndexXml = true;
        }
      }
      return (Vorhanden_Buchungen && Vorhanden_Konten_Debitoren && Vorhanden_IndexXml && Vorhanden_Saldenlisten) ? true : false;
    }
    #endregion

    /// <summary>
    /// The single provider name that SetControls accepts.
    /// </summary>
    public List<string> EmbeddedProvider()
    {
      List<string> items = new List<string>();
      items.Add("abas");
      return items;
    }
    /// <summary>
    /// True only when ProviderName equals an entry of EmbeddedProvider exactly, case included. Null
    /// or any other name gives false.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
      bool result = false;
      //Liste der eingebetteten Fremdanbieter 
      List<string> items = this.EmbeddedProvider();
      foreach (string item in items)
      {
        if (item == ProviderName)
        {
          result = true;
          break;
        }
      }
      return result;
    }
    #region " 2. Mandantenstamm "
    /// <summary>
    /// Builds one client record for the export below PathZeitraum and returns it in a one-element
    /// list. In manual mode the provider check decides whether reading happens; automatic mode
    /// assumes it can. Reading collects name and location from the index XML, standard account
    /// numbers and person-account lengths from the account master, and optionally stored client
    /// data. Every exit path returns exactly one entry, and an empty Mandantennummer marks a failed
    /// or cancelled detection.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
      Analyse FachlicherStamm = new Analyse();
      List<Mandantenstamm> Returnliste_Mandanten = new List<Mandantenstamm>();
      List<string> Mandantendatei = new List<string>();
      FileInfo fileInfo;
      Mandantenstamm mandantenstamm = new Mandantenstamm();

      #region " 2.1 Fremdanbieter Durchsuchen "
      if (ErkennungArt == "manuell")
      {
        FachlicherStamm.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
      }
      else //--> Wird beim automatischem einlesen gesetzt. Da an diesem Punkt bereits sichergestellt wurde das min.1 zu konvertierende Datei vorhanden ist.
      {
        mandantenstamm.Result = true;
      }
      #endregion

      #region " 2.2 Fehler Reaktionen "
      // On a failed check the answer of ErrorResult decides. "OK" returns a record with an empty
      // client number. Any other answer skips all reading and falls through to the final return
      // with the record as the check left it.
      if (!mandantenstamm.Result)
      {
        string Erg = FachlicherStamm.ErrorResult(ProviderName).ToString();

        if (Erg.ToString() == "OK")
        {
          mandantenstamm.Mandantennummer = string.Empty;
          Returnliste_Mandanten.Add(mandantenstamm);
          return Returnliste_Mandanten;
        }
      }
      #endregion
      else
      {
        #region " 1. Dateien Lesen "
        List<string> indexFile = new List<string>();
        // More than one postings file anywhere below the path is passed to
        // Error_AnzahlJahre_Result with the count. The method then returns an entry with Result
        // false and an empty client number, so only an export with exactly one postings file is
        // read further.
        indexFile = Directory.EnumerateFiles(PathZeitraum, "buchungen_r.csv".ToLower(), SearchOption.AllDirectories).ToList();
        if (indexFile.Count > 1)
        {
          string Erg = mandantenstamm.Error_AnzahlJahre_Result(indexFile.Count, NameDerKlasse.Split(new Char[] { '.' }).Last()).ToString();
          indexFile.Clear();
          mandantenstamm.Mandantennummer = string.Empty;
          mandantenstamm.Result = false;
          Returnliste_Mandanten.Add(mandantenstamm);
          return Returnliste_Mandanten;
        }
        try
        {
          // Every index*.xml below the path is read. Each file and each DataSupplier element
          // overwrites the same fields, so the last one found decides name and location.
          foreach (var item in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
          {
            fileInfo = new FileInfo(item);
            string ordner = fileInfo.Directory.Name;
            List<string> liste_supplieradresse = new List<string>();

            XmlDocument doc = new XmlDocument();
            doc.Load(fileInfo.FullName);


            XmlNodeList xnList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
            for (int i = 0; i < xnList.Count; i++)
            {
              // Removing every '/' turns each closing tag into a copy of its opening tag, which
              // the split below uses as separators. Slashes inside the values are removed as well.
              liste_supplieradresse.Add(xnList[i].InnerXml.Replace("/", ""));
            }

            #region " 3 Dateiwerte Adressen "
            for (int i = 0; i < liste_supplieradresse.Count; i++)
            {
              // Example: "<Name>A<Name><Location>B<Location><Comment>C<Comment>" splits into "",
              // "A", "", "B", "", "C", "". Index 1 is the name and index 3 the location. An
              // element without these tags makes the indexing throw into the catch below.
              var ListeValue = liste_supplieradresse[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
              string Name = ListeValue[1].Replace("&amp;", "und");
              string Ort = ListeValue[3];
              mandantenstamm.Beraternummer = "0";
              mandantenstamm.Name1 = Name;
              mandantenstamm.Kurzbezeichnung = Name;
              mandantenstamm.Ort = Ort;
              #endregion

              mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
              mandantenstamm.Provider = NameDerKlasse.Split(new Char[] { '.' }).Last();
              mandantenstamm.Result = true;
            }
          }
        }
        catch (Exception ex)
        {
          // XML problems are only shown to the user. The method then goes on with the account scan
          // using whatever fields were already set.
          MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        try
        {
          List<string> Konten = new List<string>();
          List<string> Sachkonten = new List<string>();
          List<int> Length_Debitoren = new List<int>();
          List<int> Length_Kreditoren = new List<int>();
          List<int> Length_Personen = new List<int>();

          // Only the first account master found is scanned, even if several exist in subfolders.
          Konten = Directory.EnumerateFiles(PathZeitraum, "kontenstamm_h.csv".ToLower(), SearchOption.AllDirectories).ToList();

          if (Konten.Count > 0)
          {
            // Column layout of the account master: field 1 holds the record type, field 2 the
            // account number and field 4 the name. All fields may be quoted.
            int SpalteKonto = 4;
            int SpalteKontonummer = 2;
            string SkrBank = string.Empty;
            string SkrFremd = string.Empty;
            string SkrGirokonto = string.Empty;
            string SkrKasse = string.Empty;
            string SkrVerbindlichkeiten = string.Empty;
            string SkrZwischenkonto = string.Empty;
            Sachkonten = File.ReadAllLines(Konten[0], encoding).ToList();

            // Each of the five scans keeps the number of the first "konto" row whose lowercase
            // name starts with a fixed label. Converting through Int64 drops leading zeros, so
            // "0001200" becomes "1200". A label that matches nothing leaves its field empty. A
            // non-numeric number or a row with fewer than five fields throws into the catch, which
            // skips all later scans and the length detection.
            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              string Wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKonto).Replace("\"", string.Empty).ToLower();

              if (wert == "konto" & Wert2.StartsWith("bank"))
              {
                SkrBank = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKontonummer).Replace("\"", string.Empty);
                SkrBank = Convert.ToString(Convert.ToInt64(SkrBank));
                break;
              }
            }

            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              string Wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKonto).Replace("\"", string.Empty).ToLower();

              if (wert == "konto" & Wert2.StartsWith("ford. aus lief. u. leist."))
              {
                SkrFremd = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKontonummer).Replace("\"", string.Empty);
                SkrFremd = Convert.ToString(Convert.ToInt64(SkrFremd));
                break;
              }
            }

            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              string Wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKonto).Replace("\"", string.Empty).ToLower();

              if (wert == "konto" & Wert2.StartsWith("geldtransit"))
              {
                SkrGirokonto = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKontonummer).Replace("\"", string.Empty);
                SkrGirokonto = Convert.ToString(Convert.ToInt64(SkrGirokonto));
                break;
              }
            }

            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              string Wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKonto).Replace("\"", string.Empty).ToLower();

              if (wert == "konto" & Wert2.StartsWith("kasse"))
              {
                SkrKasse = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKontonummer).Replace("\"", string.Empty);
                SkrKasse = Convert.ToString(Convert.ToInt64(SkrKasse));
                break;
              }
            }

            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              string Wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKonto).Replace("\"", string.Empty).ToLower();

              if (wert == "konto" & Wert2.StartsWith("verb. aus lief. u. leist."))
              {
                SkrVerbindlichkeiten = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(SpalteKontonummer).Replace("\"", string.Empty);
                SkrVerbindlichkeiten = Convert.ToString(Convert.ToInt64(SkrVerbindlichkeiten));
                break;
              }
            }

            // All found numbers are handed over in one call. The master lines stay in memory for
            // the length scan below.
            mandantenstamm.SkrParameter(mandantenstamm, SkrBank, SkrFremd, SkrGirokonto, SkrKasse, SkrZwischenkonto, string.Empty, SkrVerbindlichkeiten);
            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
          }
          // Customer and supplier numbers are normalised through double, so leading zeros are not
          // counted: "010000" is recorded as length 5. Customer lengths go to the debtor list,
          // supplier lengths to the creditor list, and both go to the combined list. Non-numeric
          // numbers are left out of all three.
          if (Sachkonten.Count > 0)
          {
            for (int l = 0; l < Sachkonten.Count; l++)
            {
              string wert = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower();
              if (wert == "kunde")
              {
                string wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(2).Replace("\"", string.Empty);
                double wertNumber;
                if (double.TryParse(wert2, out wertNumber))
                {
                  wert2 = wertNumber.ToString();
                  Length_Personen.Add(wert2.Length);
                  Length_Debitoren.Add(wert2.Length);
                }
              }
              if (wert == "lieferant")
              {
                string wert2 = Sachkonten[l].Split(new Char[] { ';' }).ElementAt(2).Replace("\"", string.Empty);
                double wertNumber;
                if (double.TryParse(wert2, out wertNumber))
                {
                  wert2 = wertNumber.ToString();
                  Length_Kreditoren.Add(wert2.Length);
                  Length_Personen.Add(wert2.Length);
                }
              }
            }
          }
          mandantenstamm.Personen_Laengen(mandantenstamm, Length_Debitoren, Length_Kreditoren, Length_Personen);
          // Personen_Laengen can clear Result. In that case a record with an empty client number
          // is returned at once, and the stored client file is not read.
          if (!mandantenstamm.Result)
          {
            mandantenstamm.Mandantennummer = string.Empty;
            Returnliste_Mandanten.Add(mandantenstamm);
            return Returnliste_Mandanten;
          }
          else
          {
            // Every length gets one more digit, matching the one-digit type prefix that
            // Buchungen_R always puts before customer and supplier numbers. For example, 5-digit
            // customer numbers become length 6. The +1 only runs when a combined length was set.
            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
            {
              mandantenstamm.Laenge_Debitoren_Min = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Min) + 1);
              mandantenstamm.Laenge_Kreditoren_Min = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Min) + 1);
              mandantenstamm.Laenge_Debitoren_Max = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Debitoren_Max) + 1);
              mandantenstamm.Laenge_Kreditoren_Max = Convert.ToString(Convert.ToInt64(mandantenstamm.Laenge_Kreditoren_Max) + 1);
              mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt64(mandantenstamm.LaengePersonenkonten) + 1);
              mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }
          }
          Length_Personen.Clear();
          Konten.Clear();
          Sachkonten.Clear();
          #endregion
        }
        catch (Exception)
        {
        }

        // Exceptions in the account scan are swallowed above, so this lookup runs regardless. A
        // stored client file, if present, is passed to MandantenstammGespeichert after all values
        // detected here have been set.
        Mandantendatei = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
        if (Mandantendatei.Count > 0)
        {
          mandantenstamm.MandantenstammGespeichert(mandantenstamm, Mandantendatei);
        }
      }

      #region " 4.3 Ergebnis in Returnlist einfügen "
      Returnliste_Mandanten.Add(mandantenstamm);
      return Returnliste_Mandanten;
      #endregion
    }
    #endregion

    #region " 3. Daten Einlesen "
    /// <summary>
    /// Locates the export files below faktoren.Path_Import and registers the configured AltSv
    /// accounts as skip accounts. It then runs the readers in a fixed order: customer, supplier and
    /// ledger master first, because they fill the label dictionary. Postings come next. Balance
    /// lists come last, because they read the labels and append opening-balance postings after the
    /// ordinary ones. A reader only runs when its file was found and its option was chosen.
    /// </summary>
    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
      #region " Fremdanbieter durchsuchen nach zu Importierenden-Dateien "
      FileInfo file;
      string path_Sachkonten = string.Empty;
      string path_Debitoren = string.Empty;
      string path_Kreditoren = string.Empty;
      string path_Buchungen = string.Empty;
      string path_Saldo_Sachkonten = string.Empty;
      string path_Saldo_Debitoren = string.Empty;
      string path_Saldo_Kreditoren = string.Empty;

      // File names are compared in lowercase. If several copies exist in subfolders, the last one
      // enumerated wins. The account master serves all three master readers, and each picks its
      // own record type from it.
      foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
      {
        file = new FileInfo(item);
        string name = file.Name.ToLower();
        if (name.Equals("kontenstamm_h.csv"))
        {
          if (faktoren.Chk_Sachkonten)
            path_Sachkonten = file.FullName;
          if (faktoren.Chk_Debitoren)
            path_Debitoren = file.FullName;
          if (faktoren.Chk_Kreditoren)
            path_Kreditoren = file.FullName;
        }
        else if (name.Equals("buchungen_r.csv"))
        {
          if (faktoren.Chk_Buchungen)
            path_Buchungen = file.FullName;
        }
        else if (name.Equals("sachkontensalden_r.csv"))
        {
          if (faktoren.Chk_Saldenlisten)
            path_Saldo_Sachkonten = file.FullName;
        }
        else if (name.Equals("kundensalden_r.csv"))
        {
          if (faktoren.Chk_Saldenlisten)
            path_Saldo_Debitoren = file.FullName;
        }
        else if (name.Equals("lieferantensalden_r.csv"))
        {
          if (faktoren.Chk_Saldenlisten)
            path_Saldo_Kreditoren = file.FullName;
        }
      }
      #endregion
      // Scaling factor 10^(length − 4): a 4-digit chart keeps factor 1, and a 6-digit chart gets
      // 100. Any other length leaves the factor at 0, so every product below becomes the key "0".
      long AltSkrLengthSachkontenProzent = 0; //-? Benötigung für Prozent-Skip.
      if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
      {
        AltSkrLengthSachkontenProzent = 1;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
      {
        AltSkrLengthSachkontenProzent = 10;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
      {
        AltSkrLengthSachkontenProzent = 100;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
      {
        AltSkrLengthSachkontenProzent = 1000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
      {
        AltSkrLengthSachkontenProzent = 10000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
      {
        AltSkrLengthSachkontenProzent = 100000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
      {
        AltSkrLengthSachkontenProzent = 1000000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
      {
        AltSkrLengthSachkontenProzent = 10000000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
      {
        AltSkrLengthSachkontenProzent = 100000000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
      {
        AltSkrLengthSachkontenProzent = 1000000000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
      {
        AltSkrLengthSachkontenProzent = 10000000000;
      }
      else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
      {
        AltSkrLengthSachkontenProzent = 100000000000;
      } //-> bis 100 Mrd

      // Each configured AltSv number is scaled to the old chart length and added once as a skip
      // key with value 0. For example, 9000 at length 6 gives "900000". The readers drop every
      // record for which SkipKonto_Check returns true.
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * AltSkrLengthSachkontenProzent), 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * AltSkrLengthSachkontenProzent)))
      {
        kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * AltSkrLengthSachkontenProzent), 0);
      }
      // Denn es darf zu keinen Sachkonten in Person gehen. + evtl wird der HaupsachkontoSachkonten übernommen.
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99001"))
      {
        kontenrahmen_Alt.dictSkipkonten.Add("99001", 0);
      }
      if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("99002"))
      {
        kontenrahmen_Alt.dictSkipkonten.Add("99002", 0);
      }

      #region " Übersicht aller Funktionen "
      //ListeStammDebitoren
      if (!string.IsNullOrEmpty(path_Debitoren))
      {
        DebitorenStamm(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      //ListeStammKreditoren
      if (!string.IsNullOrEmpty(path_Kreditoren))
      {
        KreditorenStamm(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      //ListeStammSachkonten       
      if (!string.IsNullOrEmpty(path_Sachkonten))
      {
        SachkontenStamm(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      //ListeBuchungen
      if (!string.IsNullOrEmpty(path_Buchungen))
      {
        Buchungen_R(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        // A cancel flag that is set while postings are read stops here. No balance list is read
        // and no opening-balance posting is added.
        if (faktoren.Abbruch)
        {
          return;
        }
      }

      //List_Sachkonten               
      if (!string.IsNullOrEmpty(path_Saldo_Sachkonten))
      {
        Salden_Sachkonten(path_Saldo_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      //List_Debitoren
      if (!string.IsNullOrEmpty(path_Saldo_Debitoren))
      {
        Salden_Debitoren(path_Saldo_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      //List_Kreditoren
      if (!string.IsNullOrEmpty(path_Saldo_Kreditoren))
      {
        Salden_Kreditoren(path_Saldo_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
      #endregion
    }

    #region " 3.1 Debitoren.Stamm "
    /// <summary>
    /// Reads the customer rows ("kunde") of the account master into ListeStammDebitoren. Each row
    /// gets an optional prefix, leading-zero normalisation, chart conversion, optional
    /// multiplication, a range check, labels and a summary account. Rows of other types pass
    /// without effect.
    /// </summary>
    void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        // One-based row counter, used only when reporting a row error.
        zeile++;
        Personenkonto personenkonto = new Personenkonto();
        try
        { // 3.2 Datei : Kontenstamm_h.csv | Mapping : Personenkonto 
          personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

          if (item[1].Replace("\"", "").ToLower().Equals("kunde"))
          { //-> Fremd-Kontonummer [2]                
            personenkonto.AltKonto = item[2].Replace("\"", "");
            //# Personenkonten-Prefix setzen
            if (faktoren.Praefix_Personen_Voranstellen)
              personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;

            double xy;
            // Parsing through double drops leading zeros. Without a prefix "00042" becomes "42".
            // With prefix 1 it is "100042", because the prefix is added before parsing.
            if (double.TryParse(personenkonto.AltKonto, out xy))
            {
              personenkonto.AltKonto = xy.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
            }

            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

            double wert;
            // A non-numeric conversion result is never imported. Without a chart change the
            // account is marked rejected and noted in the static hint list shared through the
            // type. With a chart change it is dropped silently.
            if (!double.TryParse(personenkonto.KONTO, out wert))
            {
              if (!faktoren.KrWechselAktiv)
              { //... Konto : {0} konvertiert nach : {1}
                personenkonto.Abgelehnt = true;
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                continue;
              }
              continue;
            }
            //# Personenkonten-Multiplikator
            if (faktoren.Multiplikator_Personenkonten > 1)
            {
              // Example: 100042 with multiplier 10 becomes 1000420. A multiplier of 1 or less
              // leaves the number unchanged.
              personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
            }

            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
            {
              // Outside the configured debtor range the user decides. OK notes the account as a
              // hint and continues with the next row. Any other answer ends this reader at once
              // and leaves the list unsorted, while DatenEinlesen still runs the remaining
              // readers.
              DialogResult erg = personenkonto.Error_Multiplizieren("Debitoren");
              if (erg == System.Windows.Forms.DialogResult.OK)
              { //... Konto : {0} konvertiert nach : {1}
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                continue;
              }
              else
              {
                return;
              }
            }

            // Field 4 serves as both long and short label, with only trailing blanks removed.
            personenkonto.BEZEICHNUNG = item[4].Replace("\"", "").TrimEnd();
            personenkonto.KURZBEZ = item[4].Replace("\"", "").TrimEnd();

            string verdichtung = string.Empty;
            if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
            {
              verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
            }
            personenkonto.VERDICHTKONTO = verdichtung;
            if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
            {
              // The summary account goes through the general chart converter. Its result must be
              // numeric, or Convert.ToInt64 in the next call throws into the row error handler.
              personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
              personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
            }

            personenkonto.TypKonto = "D";
            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

            // Beschriftungs-Dictionary damit gefüllt wird, für die Salden.
            if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
            {
              Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
            }
          }
        }
        catch (Exception ex)
        {
          // ErrorResult receives the exception and the row number. Its answer "OK" skips the row;
          // any other answer stops the reader before sorting.
          string Erg = personenkonto.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();
      //-> Sortieren
      try
      {
        // Numeric sort. A non-numeric KONTO makes the sort throw, and the list keeps file order.
        thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      }
      catch (Exception) { }
    }
    #endregion

    #region " 3.2 Kreditoren.Stamm "
    /// <summary>
    /// Same steps as DebitorenStamm, applied to supplier rows ("lieferant") with the supplier
    /// prefix, the creditor range and type "K". Customers run first and both share
    /// Dict_Beschriftungen, so a supplier whose converted number equals a customer's keeps the
    /// customer's label.
    /// </summary>
    void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Personenkonto personenkonto = new Personenkonto();
        try
        { // 3.2 Datei : Kontenstamm_h.csv | Mapping : Personenkonto 
          personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

          if (item[1].Replace("\"", "").ToLower().Equals("lieferant"))
          { //-> Fremd-Kontonummer [2]                
            personenkonto.AltKonto = item[2].Replace("\"", "");
            // Personenkonten-Prefix setzen
            if (faktoren.Praefix_Personen_Voranstellen)
              personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;

            double xy;
            if (double.TryParse(personenkonto.AltKonto, out xy))
            {
              personenkonto.AltKonto = xy.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
            }

            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

            double wert;
            if (!double.TryParse(personenkonto.KONTO, out wert))
            {
              if (!faktoren.KrWechselAktiv)
              { //... Konto : {0} konvertiert nach : {1}
                personenkonto.Abgelehnt = true;
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                continue;
              }
              continue;
            }
            //# Personenkonten-Multiplikator
            if (faktoren.Multiplikator_Personenkonten > 1)
            {
              personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
            }

            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
            {
              DialogResult erg = personenkonto.Error_Multiplizieren("Kreditoren");
              if (erg == System.Windows.Forms.DialogResult.OK)
              { //... Konto : {0} konvertiert nach : {1}
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                continue;
              }
              else
              {
                return;
              }
            }

            personenkonto.BEZEICHNUNG = item[4].Replace("\"", "").TrimEnd();
            personenkonto.KURZBEZ = item[4].Replace("\"", "").TrimEnd();

            string verdichtung = string.Empty;
            if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
            {
              verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
            }
            personenkonto.VERDICHTKONTO = verdichtung;
            if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
            {
              personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
              personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
            }

            personenkonto.TypKonto = "K";
            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

            // Beschriftungs-Dictionary damit gefüllt wird, für die Salden.
            if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
            {
              Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
            }
          }
        }
        catch (Exception ex)
        {
          string Erg = personenkonto.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();
      //-> Sortieren
      try
      {
        thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      }
      catch (Exception) { }
    }
    #endregion

    #region " 3.3 Sachkonten.Stamm "
    /// <summary>
    /// Reads ledger rows ("konto") into a local list and splits sub-accounts off. It keeps one
    /// entry per converted number, appends those entries to ListeStammSachkonten, and sorts the
    /// ledger and sub-account lists.
    /// </summary>
    void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<Sachkonto> Liste_SachkontenSTamm = new List<Sachkonto>();

      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Sachkonto sachkonto = new Sachkonto();
        Unterkonto Unterkonto = new Unterkonto();
        try
        {
          sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
          if (item[1].Replace("\"", "").ToLower().Equals("konto"))
          { //-> Fremd-Kontonummer [2]                
            sachkonto.AltKonto = item[2].Replace("\"", "");
            double xy;
            if (double.TryParse(sachkonto.AltKonto, out xy))
            {
              sachkonto.AltKonto = xy.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
            }
            sachkonto.BEZEICHNUNG = item[4].Replace("\"", "").TrimEnd();
            sachkonto.KURZBEZ = item[4].Replace("\"", "").TrimEnd();
            // The ledger converter may return "main.sub". For "4400.1" the ledger account becomes
            // 4400 and sub-account 1 receives the label before the ledger entry's own labels are
            // cleared.
            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
            string[] SachUkonto = sachkonto.KONTO.Split(new char[] { '.' });
            if (SachUkonto.Length > 1)
            {
              sachkonto.KONTO = SachUkonto[0];
              Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, SachUkonto[1], sachkonto.BEZEICHNUNG, SachUkonto[0]);
              sachkonto.KURZBEZ = "";
              sachkonto.BEZEICHNUNG = "";
            }
            double wert;
            // Numeric numbers are widened by Sachkonto_Nummern_Erweitern. Non-numeric ones are
            // rejected like person accounts, and any sub-account built from that row is dropped
            // with them.
            if (double.TryParse(sachkonto.KONTO, out wert))
            {
              sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
            }
            else
            {
              if (!faktoren.KrWechselAktiv)
              { //... Konto : {0} konvertiert nach : {1}
                sachkonto.Abgelehnt = true;
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
              }
              continue;
            }

            // Compared after widening, so this test sees the final number.
            if (sachkonto.KONTO == "90800")
            {
              sachkonto.KONTENART = "0";
              sachkonto.SATZART = "KA";
            }

            sachkonto.TypKonto = "S";
            Liste_SachkontenSTamm.Add(sachkonto);

            // Beschriftungen-Dictonary damit gefüllt wird, für die Salden.
            if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
            {
              // The label is stored after the split. For "4400.1" the cleared ledger label goes in
              // under 4400 unless an earlier row already set one.
              Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);
            }

            // Only sub-accounts whose SATZARTUKTO is "UK" after the call above are kept.
            if (Unterkonto.SATZARTUKTO == "UK")
            {
              thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
            }
          }
        }
        catch (Exception ex)
        {
          string Erg = sachkonto.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();

      #region " Fehlende Forderungen/verbindlichkeiten auf Sachkonto einfügen "
      List<string> StammKtoMenge = new List<string>();
      // Example: old accounts 4400 and 4401 that both convert to 4400 give one ledger entry, the
      // one read first. Distinct keeps the order of first appearance.
      StammKtoMenge = Liste_SachkontenSTamm.Select(s => s.KONTO).Distinct().ToList();
      foreach (string item in StammKtoMenge)
      {
        thirdPartyProvidersImport.ListeStammSachkonten.Add((Sachkonto)Liste_SachkontenSTamm.Where(k => k.KONTO == item).ToList()[0]);
      }
      StammKtoMenge.Clear();
      Liste_SachkontenSTamm.Clear();
      #endregion

      try
      {
        thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        // Ledger accounts sort by number; sub-accounts sort by main number, then sub-account
        // number. A non-numeric value shows a warning, and the list whose sort failed keeps its
        // order.
        thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
      }
      catch (Exception Ex)
      {
        MessageBox.Show(Ex.Message, "Sortieren Konten", MessageBoxButtons.OK, MessageBoxIcon.Warning);
      }
    }
    #endregion

    #region " 3.4 Buchungen.R "
    /// <summary>
    /// Turns each posting row into a Buchung against the clearing account. Account type and number
    /// give the old account, and Ermitteln_Konto gives the new one. Rejected and skip accounts are
    /// dropped. The period, document data and signed amount are set next, and rows with a zero net
    /// amount are not added.
    /// </summary>
    void Buchungen_R(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // With en-US parsing, '.' is the decimal separator whatever the machine culture is.
      CultureInfo culture_EN = CultureInfo.CreateSpecificCulture("en-US");
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Buchung buchung = new Buchung();
        Unterkonto Unterkonto = new Unterkonto();
        try
        {
          // Rows whose first field begins with "sn1" are skipped before any other field is read.
          if (item[0].Replace("\"", "").ToLower().StartsWith("sn1")) { continue; }
          buchung.MANDANT = faktoren.Mandant_Nummer_Neu; //-> Datenmenge "1" im Buchungsstapel

          #region " Erstreckt sich bei Buchungen+PersonenkontenListen um passende Kontentypen in den Saldenlisten zu ermitteln. Um dort die Paaare finden zu können. "
          // Field 31 holds the account type and field 32 the number.
          buchung.TypKonto = item[31].Replace("\"", "");

          buchung.AltKonto = item[32].Replace("\"", "");
          // Example: with prefixes 7 and 1, supplier 12345 becomes "712345" and customer 00042
          // becomes "100042". Ledger numbers get no prefix. The prefix setting applies as in the
          // master data and the balance lists.
          if (faktoren.Praefix_Personen_Voranstellen && buchung.TypKonto.ToLower() == "lieferant")
          {
            buchung.AltKonto = faktoren.Praefix_Kreditor + buchung.AltKonto;
          } //-> Um Konvertierungstechnisch den Lieferanten an oberste Kontoart-Stelle anzuheften
          else if (faktoren.Praefix_Personen_Voranstellen && buchung.TypKonto.ToLower() == "kunde")
          {
            buchung.AltKonto = faktoren.Praefix_Debitor + buchung.AltKonto;
          } //-> Um Konvertierungstechnisch den Kunden an oberste Kontoart-Stelle anzuheften

          double test;
          if (double.TryParse(buchung.AltKonto, out test))
          {
            buchung.AltKonto = test.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
          }

          // Ermitteln_Konto works from this Buchung's AltKonto and may set Abgelehnt. Rejected
          // postings go to the static hint list and are not booked.
          buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();

          if (buchung.Abgelehnt)
          {
            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
            continue;
          }

          bool Skip = false;
          // Numeric numbers are checked in their Int64 text form; any other value is checked as it
          // stands.
          if (double.TryParse(buchung.AltKonto, out test))
          {
            Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //--> Zuverdichtende und nicht zuverwendende Skips
          }
          else
          {
            Skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); //--> Zuverdichtende und nicht zuverwendende Skips
          }

          if (Skip)
          {
            continue;
          }
          #endregion

          // Field 10 is the fiscal-year month, and BuchungsMonat turns it into a date. That date
          // is written and parsed back with the current culture, and the calendar month and year
          // are taken from it.
          buchung.WjMonat = Convert.ToInt32(item[10].Replace("\"", string.Empty));
          buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
          buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
          buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
          //##
          buchung.BELEGNR = item[17].Replace("\"", "");
          // Field 15 is the document date and must parse with the current culture, or the row goes
          // to the error handler. BelegdatumsPruefung_mit_BuchungsdatumTag then compares it with
          // the booking date.
          buchung.BELEGDATUM = item[15].Replace("\"", "");
          buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
          //##
          buchung.BU_FREIESFELD3 = item[38].Replace("\"", string.Empty).TrimEnd();
          buchung.BUCHUNGSTEXT = item[3].Replace("\"", "");
          //##
          string itemBetragSoll = item[34].Replace("\"", "");
          // Contains rather than StartsWith also catches a trailing minus: "1234.50-" becomes
          // -1234.5.
          if (itemBetragSoll.Contains("-"))
            buchung.BetragSoll = Convert.ToDouble(itemBetragSoll.Replace("-", string.Empty), culture_EN) * -1;
          else
            buchung.BetragSoll = Convert.ToDouble(itemBetragSoll, culture_EN);

          string itemBetragHaben = String.Empty;
          // A row with exactly 50 fields holds the credit amount in field 48. Every other width
          // uses field 47, and a shorter row throws into the error handler.
          if (item.Count() == 50)
          { //-> In der Version Business-Edition 2011 R5 steht der Betrag an Stelle 48.
            itemBetragHaben = item[48].Replace("\"", "");
          }
          else //-> In der Version Office 18.0421 steht der Betrag an Stelle 47.
          {
            itemBetragHaben = item[47].Replace("\"", "");
          }
          if (itemBetragHaben.Contains("-"))
            buchung.BetragHaben = Convert.ToDouble(itemBetragHaben.Replace("-", string.Empty), culture_EN) * -1;
          else
            buchung.BetragHaben = Convert.ToDouble(itemBetragHaben, culture_EN);

          // Net amount is debit minus credit, rounded to cents. Debit 100 with credit 0 gives 100,
          // and debit 0 with credit 45.5 gives -45.5. Every posting uses key "4" against the
          // clearing account, so only the sign shows the side.
          buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);
          if (buchung.BETRAG == 0) { continue; } //-> Um den Buchungsstapel nicht zu belasten.
          buchung.BUCHUNGSSL = "4";
          buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

          thirdPartyProvidersImport.ListeBuchung.Add(buchung);
        }
        catch (Exception ex)
        {
          string Erg = buchung.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();
    }
    #endregion

    #region " 3.5.1 Salden.Sachkonten "
    /// <summary>
    /// Reads ledger balances into ListeSaldenSachkonten: opening balance, the year's debit and
    /// credit movements, and the closing balance. For each nonzero opening balance it adds a
    /// posting dated at fiscal-year start, unless Aufbereitung_Buchungssatz is nonzero.
    /// </summary>
    void Salden_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      CultureInfo culture_EN = CultureInfo.CreateSpecificCulture("en-US");
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Sachkonto sachkonto = new Sachkonto();
        Saldo saldo = new Saldo();
        Unterkonto Unterkonto = new Unterkonto();
        try
        { // 3.6 Datei : Sachkontensalden_r.csv | Mapping : Saldo 
          // Balances are dated at fiscal-year end; the postings built from them use the
          // fiscal-year start.
          saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
          saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

          // Field 8 holds the account number. Convert.ToInt64 below throws for non-numeric values,
          // which sends the row to the error handler.
          saldo.AltKonto = item[8].Replace("\"", "").TrimStart();

          double test;
          if (double.TryParse(saldo.AltKonto, out test))
          {
            saldo.AltKonto = test.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
          }
          // The general chart converter is used here, and any sub-account part is cut off. All
          // sub-account balances therefore appear under their main account: "4400.1" becomes 4400.
          saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
          string[] SachUkonto = saldo.KONTO.Split(new char[] { '.' });
          if (SachUkonto.Length > 1)
          {
            saldo.KONTO = SachUkonto[0];
          }

          // Skip accounts are left out before any value is stored, so they get neither a balance
          // nor an opening-balance posting.
          bool Skip = false;
          if (double.TryParse(saldo.AltKonto, out test))
          {
            Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString()); //--> Zuverdichtende und nicht zuverwendende Skips
          }
          else
          {
            Skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); //--> Zuverdichtende und nicht zuverwendende Skips
          }

          if (Skip)
          {
            continue;
          }

          // Field 9 is the signed opening balance. -250 gives EbSaldo -250 and EbHaben 250, with
          // EbSoll untouched; 250 gives EbSoll 250.
          string itemEbSaldo = item[9].Replace("\"", "").TrimStart();
          if (itemEbSaldo.StartsWith("-"))
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          else
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").TrimStart(), culture_EN);

          if (saldo.EbSaldo < 0)
            saldo.EbHaben = saldo.EbSaldo * -1;
          else
            saldo.EbSoll = saldo.EbSaldo;

          // Fields 10 and 11 are the year's debit and credit movements. Only a leading minus is
          // recognised here, while the postings reader also accepts a trailing one.
          string itemJvkzSoll = item[10].Replace("\"", "").TrimStart();
          if (itemJvkzSoll.StartsWith("-"))
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.TrimStart(), culture_EN);
          }

          string itemJvkzHaben = item[11].Replace("\"", "");
          if (itemJvkzHaben.StartsWith("-"))
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.TrimStart(), culture_EN);
          }
          saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2); //-> S-H-Error wird selbstständig gemappt.


          #region " SvJesLaufenderMonatDopplung: Kontrolle, da Cobra die von Sevdesk auf SollH und Haben Saldierte Saldi zu doppelt Buchen würde. " //-> Wird in SaldoLetzterMonat_Korrektur_SvEb_Monatsaldo() um Logik des Saldo berichtigt
          // SaldoLetzterMonat receives the raw movements before the closing balance is computed.
          saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
          #endregion
          // Example: opening 100, debit 50 and credit 30 give a closing balance of 120.
          saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

          string beschriftung = string.Empty;
          // The label comes from the master readers, looked up by converted number. If the master
          // was not read in this run, the label stays empty.
          if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
          {
            beschriftung = Dict_Beschriftungen[saldo.KONTO];
          }

          saldo.BEZEICHNUNG = beschriftung;
          thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

          // Only nonzero opening balances become postings, and only when Aufbereitung_Buchungssatz
          // is 0. The signed EbSaldo is the amount, so a credit balance of -250 is posted as -250.
          if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
          { //Neu: 21.02.2012: verursachte Fehler SR vorgänge "bereit für Db mit gleichem Konto".
            Buchung buchung = new Buchung();
            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
            buchung.WjMonat = 1;
            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
            buchung.AltKonto = saldo.AltKonto;
            buchung.KONTO = saldo.KONTO;

            Skip = false;
            if (double.TryParse(buchung.AltKonto, out test))
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //--> Zuverdichtende und nicht zuverwendende Skips
            }
            else
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); //--> Zuverdichtende und nicht zuverwendende Skips
            }

            if (Skip)
            {
              continue;
            }

            buchung.BELEGNR = "SV"; //"Saldovortrag"
            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
            buchung.BUCHUNGSSL = "7"; //-> Späterer Alleinstellungsmerkmal-Kennung.
            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
            buchung.BETRAG = saldo.EbSaldo;
            buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
          }
        }
        catch (Exception ex)
        {
          string Erg = saldo.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      // A non-numeric KONTO makes the sort that follows fail, and the list keeps file order.
      lines.Clear();
      //# Sortieren
      try
      {
        thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      }
      catch (Exception) { }
    }
    #endregion

    #region " 3.5.2 Salden.Debitoren "
    /// <summary>
    /// Works like Salden_Sachkonten for customer balances, with three differences. The customer
    /// prefix and multiplier are applied as in DebitorenStamm. No sub-account part is cut off. Skip
    /// accounts still get a balance entry and only lose their opening-balance posting.
    /// </summary>
    void Salden_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      CultureInfo culture_EN = CultureInfo.CreateSpecificCulture("en-US");
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Sachkonto sachkonto = new Sachkonto();
        Saldo saldo = new Saldo();
        Unterkonto Unterkonto = new Unterkonto();
        try
        { // 3.6 Datei : Kundensalden_r.csv | Mapping : Saldo 
          saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
          saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

          saldo.AltKonto = item[8].Replace("\"", "").TrimStart();
          //# Personenkonten-Prefix setzen
          if (faktoren.Praefix_Personen_Voranstellen)
            saldo.AltKonto = faktoren.Praefix_Debitor + saldo.AltKonto;

          double test;
          if (double.TryParse(saldo.AltKonto, out test))
          {
            saldo.AltKonto = test.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
          }
          // Converted with the general chart converter rather than the person-account one used in
          // DebitorenStamm, then multiplied. A label is found only when both paths give the same
          // number.
          saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
          //# Personenkonten-Multiplikator
          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            saldo.KONTO = Convert.ToString(Convert.ToInt64(saldo.KONTO) * faktoren.Multiplikator_Personenkonten);
          }

          string itemEbSaldo = item[9].Replace("\"", "").TrimStart();
          if (itemEbSaldo.StartsWith("-"))
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          else
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").TrimStart(), culture_EN);

          if (saldo.EbSaldo < 0)
            saldo.EbHaben = saldo.EbSaldo * -1;
          else
            saldo.EbSoll = saldo.EbSaldo;

          string itemJvkzSoll = item[10].Replace("\"", "").TrimStart();
          if (itemJvkzSoll.StartsWith("-"))
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.TrimStart(), culture_EN);
          }

          string itemJvkzHaben = item[11].Replace("\"", "");
          if (itemJvkzHaben.StartsWith("-"))
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.TrimStart(), culture_EN);
          }
          saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2); //-> S-H-Error wird selbstständig gemappt. 
          #region " SvJesLaufenderMonatDopplung: Kontrolle, da Cobra die von Sevdesk auf SollH und Haben Saldierte Saldi zu doppelt Buchen würde. " //-> Wird in SaldoLetzterMonat_Korrektur_SvEb_Monatsaldo() um Logik des Saldo berichtigt
          saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
          #endregion
          saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

          string beschriftung = string.Empty;
          if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
          {
            beschriftung = Dict_Beschriftungen[saldo.KONTO];
          }

          saldo.BEZEICHNUNG = beschriftung;
          thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

          // The opening-balance posting uses Neu_Skr_Sv_Deb as counter account. For a skip account
          // the row ends inside this block, after its balance has already been added.
          if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
          {
            Buchung buchung = new Buchung();
            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
            buchung.WjMonat = 1;
            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
            buchung.AltKonto = saldo.AltKonto;
            buchung.KONTO = saldo.KONTO;

            bool Skip = false;
            if (double.TryParse(buchung.AltKonto, out test))
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //--> Zuverdichtende und nicht zuverwendende Skips
            }
            else
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); //--> Zuverdichtende und nicht zuverwendende Skips
            }

            if (Skip)
            {
              continue;
            }

            buchung.BELEGNR = "SV"; //"Saldovortrag"
            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
            buchung.BUCHUNGSSL = "7"; //-> Späterer Alleinstellungsmerkmal-Kennung.
            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
            buchung.BETRAG = saldo.EbSaldo;
            buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
          }
        }
        catch (Exception ex)
        {
          string Erg = saldo.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();
      // Numeric sort without a try block, so a non-numeric number throws out of the method.
      thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }
    #endregion

    #region " 3.5.3 Salden.Kreditoren "
    /// <summary>
    /// Mirror of Salden_Debitoren for supplier balances, using the supplier prefix and
    /// Neu_Skr_Sv_Kred as counter account.
    /// </summary>
    void Salden_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      CultureInfo culture_EN = CultureInfo.CreateSpecificCulture("en-US");
      List<string[]> lines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int zeile = 0;
      foreach (string[] item in lines)
      {
        zeile++;
        Sachkonto sachkonto = new Sachkonto();
        Saldo saldo = new Saldo();
        Unterkonto Unterkonto = new Unterkonto();
        try
        { // 3.6 Datei : Lieferantensalden_r.csv | Mapping : Saldo 
          saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
          saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

          saldo.AltKonto = item[8].Replace("\"", "").TrimStart();
          //# Personenkonten-Prefix setzen
          if (faktoren.Praefix_Personen_Voranstellen)
            saldo.AltKonto = faktoren.Praefix_Kreditor + saldo.AltKonto;

          double test;
          if (double.TryParse(saldo.AltKonto, out test))
          {
            saldo.AltKonto = test.ToString(); //--> Um Fahler aufgrund von fehler einträgen in Kobil zu vermeiden.                           
          }
          // Example with prefix 7 and multiplier 10: "0815" becomes "70815". If the converter
          // returns 70815, the stored number is 708150.
          saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

          //# Personenkonten-Multiplikator
          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            saldo.KONTO = Convert.ToString(Convert.ToInt64(saldo.KONTO) * faktoren.Multiplikator_Personenkonten);
          }        

          string itemEbSaldo = item[9].Replace("\"", "").TrimStart();
          if (itemEbSaldo.StartsWith("-"))
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          else
            saldo.EbSaldo = Convert.ToDouble(item[9].Replace("\"", "").TrimStart(), culture_EN);

          if (saldo.EbSaldo < 0)
            saldo.EbHaben = saldo.EbSaldo * -1;
          else
            saldo.EbSoll = saldo.EbSaldo;

          string itemJvkzSoll = item[10].Replace("\"", "").TrimStart();
          if (itemJvkzSoll.StartsWith("-"))
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkzSoll = Convert.ToDouble(itemJvkzSoll.TrimStart(), culture_EN);
          }

          string itemJvkzHaben = item[11].Replace("\"", "");
          if (itemJvkzHaben.StartsWith("-"))
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.Replace("-", string.Empty).TrimStart(), culture_EN) * -1;
          }
          else
          {
            saldo.JvkZHaben = Convert.ToDouble(itemJvkzHaben.TrimStart(), culture_EN);
          }
          saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2); //-> S-H-Error wird selbstständig gemappt. 
          #region " SvJesLaufenderMonatDopplung: Kontrolle, da Cobra die von Sevdesk auf SollH und Haben Saldierte Saldi zu doppelt Buchen würde. " //-> Wird in SaldoLetzterMonat_Korrektur_SvEb_Monatsaldo() um Logik des Saldo berichtigt
          saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
          #endregion
          saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

          string beschriftung = string.Empty;
          if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
          {
            beschriftung = Dict_Beschriftungen[saldo.KONTO];
          }

          saldo.BEZEICHNUNG = beschriftung;
          thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);

          // Same rule as for customers: a skip account keeps its balance entry and gets no
          // opening-balance posting.
          if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
          {
            Buchung buchung = new Buchung();
            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
            buchung.WjMonat = 1;
            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
            buchung.AltKonto = saldo.AltKonto;
            buchung.KONTO = saldo.KONTO;

            bool Skip = false;
            if (double.TryParse(buchung.AltKonto, out test))
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //--> Zuverdichtende und nicht zuverwendende Skips
            }
            else
            {
              Skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto); //--> Zuverdichtende und nicht zuverwendende Skips
            }

            if (Skip)
            {
              continue;
            }

            buchung.BELEGNR = "SV"; //"Saldovortrag"
            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
            buchung.BUCHUNGSSL = "7"; //-> Späterer Alleinstellungsmerkmal-Kennung.
            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
            buchung.BETRAG = saldo.EbSaldo;
            buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
          }
        }
        catch (Exception ex)
        {
          string Erg = saldo.ErrorResult(ex, zeile).ToString();
          if (Erg.ToString() == "OK") { continue; }
          else { return; }
        }
      }
      lines.Clear();
      thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }
    #endregion
    #endregion
  }
  #endregion
}
