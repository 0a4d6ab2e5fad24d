/*
 * Imports one client's accounting export, made of semicolon-separated CSV files plus an index.xml,
 * into the toolbox's import model. CanConvert recognises the export by its file names, and
 * MandantenstammAusWirtschaftsjahr builds a single client master record from the company file, the
 * fiscal-year text in index.xml and the account lists. DatenEinlesen then finds the selected CSV
 * files under faktoren.Path_Import and fills the lists of ThirdPartyProvidersImport in a fixed
 * order: ledger accounts, customers, suppliers, then bookings. All file reads share the encoding
 * property. A row error opens a dialog whose answer decides whether to skip the row or stop the
 * whole file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
  /// <summary>
  /// Provider implementation whose properties are fixed capability flags read by the caller to set
  /// up its options, and whose methods do detection, master-record building and data import.
  /// </summary>
  public class HscFinanzPlus : IThirdPartyProvider
  {
    /// <summary>
    /// Windows code page 1252, used by every ReadAllLines and PrepareData call in this class; the
    /// umlaut in the "saldenvorträge" label search only matches if the files really use this code
    /// page.
    /// </summary>
    public Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252); //ANSI

    /// <summary>
    /// Fixed processing mode, read-only for callers.
    /// </summary>
    public string Aufbereitungsart { get => "Verrechnungskonto"; }
    /// <summary>
    /// The three settable flags are stored here but never read by this class.
    /// </summary>
    public bool Automatically { get; set; }
    public bool cbx_Aufbereitung_Enabled { get; set; }
    public bool Buchungskreisverwaltung { get; set; }
    public bool Controlling_Verwaltung { get => false; }
    public bool Steuerschluessel_Verwaltung { get => false; }

    //Anlagenbuchhaltung
    public bool chk_Anlagenbuchhaltung_Enabled { get => false; }
    /// <summary>
    /// Each Enabled/Checked pair fixes one option: Enabled false with Checked false keeps the
    /// option off and locked.
    /// </summary>
    public bool chk_Anlagenbuchhaltung_Checked { get => false; }

    //Buchungen
    public bool chk_Buchungen_Enabled { get => true; }
    /// <summary>
    /// Enabled and Checked both true means the option starts selected and the user may clear it.
    /// </summary>
    public bool chk_Buchungen_Checked { get => true; }

    //Debitoren
    public bool chk_Debitoren_Enabled { get => true; }
    public bool chk_Debitoren_Checked { get => true; }

    //Finanzbuchhaltung
    public bool chk_Finanzbuchhaltung_Enabled { get => true; }
    public bool chk_Finanzbuchhaltung_Checked { get => true; }

    //Kreditoren
    public bool chk_Kreditoren_Enabled { get => true; }
    public bool chk_Kreditoren_Checked { get => true; }

    //Mandant
    public bool chk_Mandant_Enabled { get => false; }
    /// <summary>
    /// Enabled false with Checked true keeps the client option always on and locked.
    /// </summary>
    public bool chk_Mandant_Checked { get => true; }

    //OP-Listen
    public bool chk_OpListen_Enabled { get => false; }
    /// <summary>
    /// Open-item and balance lists are not offered for this source.
    /// </summary>
    public bool chk_OpListen_Checked { get => false; }

    //Sachkonten
    public bool chk_Sachkonten_Enabled { get => true; }
    public bool chk_Sachkonten_Checked { get => true; }

    //Saldenliste
    public bool chk_SaldenListen_Enabled { get => false; }
    public bool chk_SaldenListen_Checked { get => false; }

    //'Dokumente Aufbereiten
    public bool Dokumente_Aufbereiten { get => false; }

    //Freie Felder
    public bool FreieFelder { get => true; }

    /// <summary>
    /// Fixed true for this provider; only exposed, not read here.
    /// </summary>
    public bool skipKonten_Standard { get => true; }

    //Präfix
    public bool Praefix_Freischalten { get => false; }
    /// <summary>
    /// Prefix handling is switched off entirely, so both prefix values stay 0.
    /// </summary>
    public bool Praefix_Chk_Ersetzen_Checked { get => false; }
    public bool Praefix_Chk_Voranstellen_Checked { get => false; }
    public bool Praefix_Chk_Ersetzen_Enabled { get => false; }
    public bool Praefix_Chk_Voranstellen_Enabled { get => false; }
    public int Praefix_Txt_Debitoren_Value { get => 0; }
    public int Praefix_Txt_Kreditoren_Value { get => 0; }

    /// <summary>
    /// The class does not override ToString, so this is the full type name; callers take
    /// Split('.').Last() to get the bare class name "HscFinanzPlus".
    /// </summary>
    public string NameDerKlasse { get => ToString(); }

    /// <summary>
    /// Returns true only when the given paths together contain all four markers, each matched
    /// case-insensitively as a substring of the file name alone; order and duplicates do not
    /// matter, and an empty sequence gives false.
    /// </summary>
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
      string searchTerm_betrieb = "betrieb";
      string searchTerm_buchungen = "buchungen.csv";
      string searchTerm_sachkonten = "sachkonten.csv";
      string searchTerm_index = "index.xml";

      bool isMatch_betrieb = false;
      bool isMatch_buchungen = false;
      bool isMatch_sachkonten = false;
      bool isMatch_index = false;

      // Every name is tested against all four terms, so one file whose name contains two terms
      // sets both flags.
      foreach (string file in FremdanbieterInfos)
      {
        FileInfo fi = new FileInfo(file);
        if (fi.Name.ToLower().Contains(searchTerm_betrieb))
        {
          isMatch_betrieb = true;
        }
        if (fi.Name.ToLower().Contains(searchTerm_buchungen))
        {
          isMatch_buchungen = true;
        }
        if (fi.Name.ToLower().Contains(searchTerm_sachkonten))
        {
          isMatch_sachkonten = true;
        }
        if (fi.Name.ToLower().Contains(searchTerm_index))
        {
          isMatch_index = true;
        }
      }

      // Example: "Betrieb_01.csv", "Buchungen.csv", "Sachkonten.csv" and "index.xml" give true;
      // without the index.xml entry the result is false.
      if (isMatch_buchungen && isMatch_betrieb && isMatch_sachkonten && isMatch_index)
      {
        return true;
      }
      else
      {
        return false;
      }
    }
    /// <summary>
    /// Returns the single provider name this class handles.
    /// </summary>
    public List<string> EmbeddedProvider()
    {
      List<string> test = new List<string> { "HSC-FinanzPlus" };
      return test;
    }
    /// <summary>
    /// True only when ProviderName equals an entry of EmbeddedProvider exactly, with case-sensitive
    /// comparison.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
      bool result = false;
      List<string> test = EmbeddedProvider();
      foreach (string item in test)
      {
        if (item == ProviderName)
        {
          result = true;
          break;
        }
      }
      return result;
    }
    /// <summary>
    /// Builds one Mandantenstamm and returns it in a one-element list on every return path; failure
    /// cases return the record with an empty Mandantennummer and, in the later checks, Result
    /// false. Most read errors are shown in a message box, and the record keeps whatever was filled
    /// before the failure.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
      Analyse analyse = new Analyse();
      List<Mandantenstamm> retVal = new List<Mandantenstamm>();
      FileInfo fi;
      string path;
      List<string> listAllFiles = new List<string>();
      Mandantenstamm mandantenstamm = new Mandantenstamm();

      // Only the exact string "manuell" runs the manual check; any other value is treated as
      // automatic and marks the record valid.
      if (ErkennungArt == "manuell")
      {
        //Erkennung manuell
        analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
      }
      else
      {
        //Erkennung automatisch
        mandantenstamm.Result = true;
      }

      // After a failed manual check, an "OK" answer from ErrorResult returns at once; any other
      // answer skips all file reading and continues to the length flags and saved-data step below.
      if (!mandantenstamm.Result)
      {
        if (analyse.ErrorResult(ProviderName).ToString() == "OK")
        {
          //Analyse lieferte keine Werte im Wirtschaftsjahr
          mandantenstamm.Mandantennummer = string.Empty;
          retVal.Add(mandantenstamm);
          return retVal;
        }
      }
      else
      {
        //Weitere Abfragen
        List<string> listOfFiles = new List<string>();
        // More than one company file anywhere below the period folder is treated as several data
        // sets and stops detection.
        listOfFiles = Directory.EnumerateFiles(PathZeitraum, "betrieb*.*", SearchOption.AllDirectories).ToList();
        if (listOfFiles.Count > 1)
        {
          (mandantenstamm.Error_AnzahlJahre_Result(listOfFiles.Count, NameDerKlasse.Split('.').Last())).ToString();
          listOfFiles.Clear();

          mandantenstamm.Mandantennummer = string.Empty;
          mandantenstamm.Result = false;
          retVal.Add(mandantenstamm);
          return retVal;
        }

        try//Betrieb auslesen
        {
          // Every line of every matching file overwrites the same fields, so the last line of the
          // last file wins. A line with fewer than 12 fields throws here, is shown by the inner
          // catch, and the rest of that file is skipped.
          foreach (string file in Directory.EnumerateFiles(PathZeitraum, "betrieb*.csv".ToLower(), SearchOption.AllDirectories))
          {
            fi = new FileInfo(file);
            string Name = fi.Name.ToLower();
            path = fi.FullName;
            try
            {

              listAllFiles = File.ReadAllLines(path, encoding).ToList();
              for (int item = 0; item < listAllFiles.Count; item++)
              {
                string[] columns = listAllFiles[item].Split(';');

                mandantenstamm.Name1 = columns[2].Replace("\"", ""); //Firma
                mandantenstamm.Name2 = columns[0].Replace("\"", ""); //Kurzbeschrieb
                mandantenstamm.Strasse = columns[5].Replace("\"", "");
                mandantenstamm.Plz = columns[6].Replace("\"", "");
                mandantenstamm.Ort = columns[7].Replace("\"", "");
                mandantenstamm.FinanzamtNummer = columns[8].Replace("\"", ""); //Steuerberaternummer
                mandantenstamm.SteuerNummer = columns[9].Replace("\"", "");
                mandantenstamm.UstID = columns[11].Replace("\"", "");
                // Remembers the folder holding the company file as the location of the original
                // data.
                mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
              }
            }
            catch (Exception exc3)
            {
              MessageBox.Show(exc3.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
          }
        }
        catch (Exception exc2)
        {
          MessageBox.Show(exc2.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        try//Wirtschaftsjahr auslesen - Index
        {
          // Reads each DataSupplier element of every index.xml; the last element processed sets
          // the fiscal year.
          foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
          {
            List<string> listDataSupplier = new List<string>();
            XmlDocument xmlDoc = new XmlDocument();
            try 
            {              
              xmlDoc.Load(file);
              XmlNodeList nodeList = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
              for (int i = 0; i <= nodeList.Count - 1; i++)
              {
                // Removing every "/" turns closing tags into opening ones, so the split below also
                // cuts at closing tags; slashes inside the text are removed too.
                listDataSupplier.Add(nodeList[i].InnerXml.Replace("/", ""));
              }
              
              for (int i = 0; i <= listDataSupplier.Count - 1; i++)
              {
                string[] delimeters = { "<Name>", "<Location>", "<Comment>" };
                // Trace: "<Name>X</Name><Location>Y</Location><Comment>Z</Comment>" becomes
                // "<Name>X<Name><Location>Y<Location><Comment>Z<Comment>", which splits into "",
                // "X", "", "Y", "", "Z", "", so index 5 is the Comment text; it is then split on
                // single spaces.
                string[] lstWortZeitraum = listDataSupplier[i].Split(delimeters, StringSplitOptions.None)[5].Split(' ');
                // Word 8 of the comment is the start date and word 10 the end date, each split on
                // "." into day, month and year; fewer words or parts throw and are reported as a
                // faulty index.xml.
                string[] wjBeginn = lstWortZeitraum[8].Split('.');
                mandantenstamm.WjBeginnTag = wjBeginn[0];
                mandantenstamm.WjBeginnMonat = wjBeginn[1];
                mandantenstamm.WjBeginnJahr = wjBeginn[2];
                // The record's year is the start year of the fiscal year, not the end year.
                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                string[] wjEnde = lstWortZeitraum[10].Split('.');
                mandantenstamm.WjEndeTag = wjEnde[0];
                mandantenstamm.WjEndeMonat = wjEnde[1];
                mandantenstamm.WjEndeJahr = wjEnde[2];
                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
              }
            }
            catch (Exception exc1)
            {
              MessageBox.Show(exc1.Message, "Fehlerhafte index.xml", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }          
          }
        }
        catch (Exception)
        {
          //Weder Datei index.xml noch weiteres gefunden um das Wirtschaftsjahr zu ermitteln.
        }

        // Finds the key ledger accounts by label and derives the length of the customer and
        // supplier account numbers. Any exception here is shown, and the record keeps whatever
        // was set before the failure.
        try//Sachkontenlänge
        {
          List<string> listOfFiles_S = new List<string>();
          List<string> stringListLineS = new List<string>();

          List<string> listOfFiles_K = new List<string>();
          List<string> stringListLineDK = new List<string>();
          List<int> aLength = new List<int>();

          List<string> listOfFiles_Kred = new List<string>();
          List<string> stringListLineK = new List<string>();
          List<int> bLength = new List<int>();

          List<int> firstNumber = new List<int>();

          // Only the first ledger-account file found is read.
          listOfFiles_S = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
          if (listOfFiles_S.Count > 0)
          {
            // Column 0 holds the account number and column 1 the label; every label search below
            // uses column 1.
            int index_Column_Konto = 0;
            int value_Bezeichnung_Bank = 1;

            string value_Bezeichnung_Banken = string.Empty;

            string value_Bezeichnung_FLL = string.Empty;

            string value_Bezeichnung_Geldtransitkonto = string.Empty;

            string value_Bezeichnung_Kasse = string.Empty;

            string value_Bezeichnung_Edv = string.Empty;

            string value_Bezeichnung_Saldenvortrag = string.Empty;

            string value_Bezeichnung_Jahreserfolge = string.Empty;

            stringListLineS = File.ReadAllLines(listOfFiles_S[0], encoding).ToList();

            // Each loop takes the first row whose label, without quotes and in lower case, starts
            // with the prefix. The Int64 round trip drops leading zeros, for example "01200"
            // becomes "1200". A non-numeric number throws to the outer catch, which also skips the
            // person-account lengths. With no match the value stays empty.
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
              {
                value_Bezeichnung_Banken = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Banken = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Banken)); //Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
              {
                value_Bezeichnung_FLL = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_FLL = Convert.ToString(Convert.ToInt64(value_Bezeichnung_FLL)); //Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
              {
                value_Bezeichnung_Geldtransitkonto = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Geldtransitkonto = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Geldtransitkonto)); //Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
              {
                value_Bezeichnung_Kasse = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Kasse = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Kasse));//Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
              {
                value_Bezeichnung_Edv = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Edv = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Edv));//Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
              {
                value_Bezeichnung_Saldenvortrag = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Saldenvortrag = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Saldenvortrag));//Number in Stringauswandeln
                break;
              }
            }
            for (int i = 0; i < stringListLineS.Count; i++)
            {
              // The account found by this label is passed as the last SkrParameter argument.
              if (stringListLineS[i].Split(';').ElementAt(value_Bezeichnung_Bank).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
              {
                value_Bezeichnung_Jahreserfolge = stringListLineS[i].Split(';').ElementAt(index_Column_Konto).Replace("\"", string.Empty);
                value_Bezeichnung_Jahreserfolge = Convert.ToString(Convert.ToInt64(value_Bezeichnung_Jahreserfolge));//Number in Stringauswandeln
                break;
              }
            }
            // Hands all seven found account numbers to the record, with empty strings where no
            // label matched.
            mandantenstamm.SkrParameter(mandantenstamm, value_Bezeichnung_Banken,
                                                        value_Bezeichnung_FLL,
                                                        value_Bezeichnung_Geldtransitkonto,
                                                        value_Bezeichnung_Kasse,
                                                        value_Bezeichnung_Edv, 
                                                        value_Bezeichnung_Saldenvortrag, 
                                                        value_Bezeichnung_Jahreserfolge);
          }

          // Collects the length of column 0 of every customer line, including any header line. For
          // example "\"010001\"" becomes "010001", parses to 10001 and gives length 5; a
          // non-numeric value such as "Konto" keeps its own length.
          listOfFiles_K = Directory.EnumerateFiles(PathZeitraum, "kunden.csv".ToLower(), SearchOption.AllDirectories).ToList();
          if (listOfFiles_K.Count > 0)
          {
            stringListLineDK = File.ReadAllLines(listOfFiles_K[0], encoding).ToList();
            foreach (string stringLine in stringListLineDK)
            {
              
              string buff2e = stringLine.Split(';').ElementAt(0).Replace("\"", string.Empty);
              Double result;

              if (Double.TryParse(buff2e, out result))
              {
                buff2e = result.ToString();
              }

              aLength.Add(buff2e.Length);
              // firstNumber collects the customer lengths first and then the supplier lengths, in
              // file order.
              firstNumber.Add(buff2e.Length);
            }
          }
          listOfFiles_Kred = Directory.EnumerateFiles(PathZeitraum, "lieferanten.csv".ToLower(), SearchOption.AllDirectories).ToList();
          if (listOfFiles_Kred.Count > 0)
          {
            stringListLineK = File.ReadAllLines(listOfFiles_Kred[0], encoding).ToList();
            foreach (string stringLine in stringListLineK)
            {
              string buff2 = stringLine.Split(';').ElementAt(0).Replace("\"", string.Empty);
              Double result;

              if (Double.TryParse(buff2, out result))
              {
                buff2 = result.ToString();
              }
              bLength.Add(buff2.Length);
              firstNumber.Add(buff2.Length);
            }
          }

          // Personen_Laengen judges the collected lengths; if it leaves Result false, the record
          // is returned with an empty Mandantennummer.
          mandantenstamm.Personen_Laengen(mandantenstamm, aLength, bLength, firstNumber);
          if (!mandantenstamm.Result)
          {
            mandantenstamm.Mandantennummer = string.Empty;
            retVal.Add(mandantenstamm);
            return retVal;
          }

          aLength.Clear();
          bLength.Clear();
          firstNumber.Clear();
          listOfFiles_Kred.Clear();
          stringListLineS.Clear();
          stringListLineDK.Clear();
          stringListLineK.Clear();
          listOfFiles_S.Clear();
          listOfFiles_K.Clear();
        }
        catch (Exception exc2)
        {
          MessageBox.Show(exc2.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }
      }

      // Marks a length as determined when any earlier step filled it.
      if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
      {
        mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
      }

      if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
      {
        mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
      }

      List<string> listOfFiles_Toolbox = new List<string>();
      // A saved toolbox client file anywhere below the period folder is passed on to
      // MandantenstammGespeichert; this also runs after a failed manual check that did not return.
      listOfFiles_Toolbox = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
      if (listOfFiles_Toolbox.Count > 0)
      {
        mandantenstamm.MandantenstammGespeichert(mandantenstamm, listOfFiles_Toolbox);
      }

      retVal.Add(mandantenstamm);

      return retVal;
    }
    /// <summary>
    /// Picks the four known CSV files by exact, case-insensitive name, each only when its option in
    /// faktoren is checked; if several files share a name, the last one enumerated is used. Files
    /// are then processed as ledger accounts, customers, suppliers and bookings, each step
    /// appending to the shared import lists.
    /// </summary>
    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
      // 
      // Einlesen Daten
      //

      FileInfo fileInfo;
      string path_Buchungen = string.Empty;
      string path_Kunden = string.Empty;
      string path_Lieferanten = string.Empty;
      string path_Sachkonten = string.Empty;

      foreach (string path in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
      {
        fileInfo = new FileInfo(path);
        string fileName = fileInfo.Name.ToLower();

        if (fileName.Equals("buchungen.csv"))
        {
          if (faktoren.Chk_Buchungen)
          {
            path_Buchungen = fileInfo.FullName;
          }
        }
        else if (fileName.Equals("kunden.csv"))
        {
          if (faktoren.Chk_Debitoren)
          {
            path_Kunden = fileInfo.FullName;
          }
        }
        else if (fileName.Equals("lieferanten.csv"))
        {
          if (faktoren.Chk_Kreditoren)
          {
            path_Lieferanten = fileInfo.FullName;
          }
        }
        else if (fileName.Equals("sachkonten.csv"))
        {
          if (faktoren.Chk_Sachkonten)
          {
            path_Sachkonten = fileInfo.FullName;
          }
        }
      }

      if (!string.IsNullOrEmpty(path_Sachkonten))
      {
        Sachkonten(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
      if (!string.IsNullOrEmpty(path_Kunden))
      {
        Debitoren(path_Kunden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
      if (!string.IsNullOrEmpty(path_Lieferanten))
      {
        Kreditoren(path_Lieferanten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
      if (!string.IsNullOrEmpty(path_Buchungen))
      {
        Kontenblaetter(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
    }
    /// <summary>
    /// Reads every customer row into a Personenkonto. fieldcount is the 1-based row number passed
    /// to ErrorResult. Rows need at least 12 fields, because columns 2, 5 to 9 and 11 are read.
    /// </summary>
    void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> pathCsv = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int fieldcount = 0;
      foreach (var Field in pathCsv)
      {
        fieldcount += 1;
        Personenkonto personenkonto = new Personenkonto();

        try
        {
          personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

          personenkonto.AltKonto = Field[0].Replace("\"", ""); /*1*/

          double d;
          // Normalises numeric account numbers, for example "00123" becomes "123"; non-numeric
          // text is kept for the converter.
          if (double.TryParse(personenkonto.AltKonto, out d))
          {
            personenkonto.AltKonto = d.ToString();
          }

          // The old account is mapped through the old chart of accounts. A non-numeric result is
          // added to the static hint list as rejected when no chart change is active, and skipped
          // without a note when a change is active.
          personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
          double number;
          if (!double.TryParse(personenkonto.KONTO, out number))
          {
            if (!faktoren.KrWechselAktiv)
            {
              personenkonto.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
              continue;
            }
            else if (faktoren.KrWechselAktiv)
            {
              continue;
            }
          }

          // Example: account 10001 with multiplier 10 becomes 100010; a multiplier of 1 or less
          // leaves it unchanged.
          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
          }
          // Accounts outside the customer range open a dialog. OK records the account in the hint
          // list and skips it; any other answer stops the whole file, so the list is left
          // unsorted.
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

          // The name in column 2 fills both the short name and the full name.
          personenkonto.KURZBEZ = Field[2].Replace("\"", ""); /*3*/
          personenkonto.BEZEICHNUNG = Field[2].Replace("\"", ""); /*3*/

          personenkonto.STRASSE = Field[5].Replace("\"", "");

          personenkonto.LAND = Field[6].Replace("\"", "");
          // Only a two-character country value is also taken as ISO code, for example "CH", while
          // "Schweiz" only fills LAND.
          if (Field[6].Replace("\"", "").Length > 0 && Field[6].Replace("\"", "").Length == 2)
          {
            personenkonto.LandIsoCode = Field[6].Replace("\"", "");
          }
          personenkonto.PLZ = Field[7].Replace("\"", "");
          personenkonto.ORT = Field[8].Replace("\"", "");

          personenkonto.VERDICHTKONTO = Field[9].Replace("\"", "");

          personenkonto.USTID = Field[11].Replace("\"", "");

          thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
        }
        catch (Exception exc2)
        {
          // An "OK" answer skips the faulty row; any other answer ends the import of this file.
          if (personenkonto.ErrorResult(exc2, fieldcount).ToString() == "OK") { continue; }
          else { return; }
        }
      }

      pathCsv.Clear();
      // Sorts the whole customer list, including any entries already present, by numeric account;
      // a non-numeric KONTO throws here.
      var sort = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
      thirdPartyProvidersImport.ListeStammDebitoren = sort.ToList();
    }
    /// <summary>
    /// Same steps as Debitoren, but checks the supplier range, names "Kreditoren" in the range
    /// dialog, and fills ListeStammKreditoren.
    /// </summary>
    void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> pathCsv = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int fieldcount = 0;
      foreach (var Field in pathCsv)
      {
        fieldcount += 1;
        Personenkonto personenkonto = new Personenkonto();

        try
        {
          personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

          personenkonto.AltKonto = Field[0].Replace("\"", ""); /*1*/


          double d;
          if (double.TryParse(personenkonto.AltKonto, out d))
          {
            personenkonto.AltKonto = d.ToString();
          }

          personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
          double number;
          if (!double.TryParse(personenkonto.KONTO, out number))
          {
            if (!faktoren.KrWechselAktiv)
            {
              personenkonto.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
              continue;
            }
            else if (faktoren.KrWechselAktiv)
            {
              continue;
            }
          }

          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
          }
          // The supplier range check uses the same multiplied account as the customer case.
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

          personenkonto.KURZBEZ = Field[2].Replace("\"", ""); /*3*/
          personenkonto.BEZEICHNUNG = Field[2].Replace("\"", ""); /*3*/

          personenkonto.STRASSE = Field[5].Replace("\"", "");

          personenkonto.LAND = Field[6].Replace("\"", "");
          if (Field[6].Replace("\"", "").Length > 0 && Field[6].Replace("\"", "").Length == 2)
          {
            personenkonto.LandIsoCode = Field[6].Replace("\"", "");
          }
          personenkonto.PLZ = Field[7].Replace("\"", "");
          personenkonto.ORT = Field[8].Replace("\"", "");

          personenkonto.VERDICHTKONTO = Field[9].Replace("\"", "");

          personenkonto.USTID = Field[11].Replace("\"", "");

          thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
        }
        catch (Exception exc2)
        {
          if (personenkonto.ErrorResult(exc2, fieldcount).ToString() == "OK") { continue; }
          else { return; }
        }
      }

      pathCsv.Clear();
      var sort = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
      thirdPartyProvidersImport.ListeStammKreditoren = sort.ToList();
    }
    /// <summary>
    /// Reads every ledger-account row into a Sachkonto and, for converted numbers containing a dot,
    /// also into a sub-account; accounts above the upper ledger bound are dropped without notice.
    /// </summary>
    void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> pathCsv = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int fieldcount = 0;
      foreach (var Field in pathCsv)
      {
        fieldcount += 1;
        Sachkonto sachkonto = new Sachkonto();
        Unterkonto unterkonto = new Unterkonto();
        try
        {
          sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

          // The Int64 conversion throws on anything but an integer, for example "1200.5" or text,
          // and that row goes to ErrorResult; it also drops leading zeros, so the following double
          // parse changes nothing.
          sachkonto.AltKonto = Convert.ToInt64(Field[0].Replace("\"", "")).ToString();
          double d;
          if (double.TryParse(sachkonto.AltKonto, out d))
          {
            sachkonto.AltKonto = d.ToString();
          }

          sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
          double number;
          if (!double.TryParse(sachkonto.KONTO, out number))
          {
            if (!faktoren.KrWechselAktiv)
            {
              sachkonto.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
              continue;
            }
            else if (faktoren.KrWechselAktiv)
            {
              continue;
            }
          }

          // Column 1 fills both the short name and the full name.
          sachkonto.KURZBEZ = Field[1].Replace("\"", "");
          sachkonto.BEZEICHNUNG = Field[1].Replace("\"", "");

          //Unterkonto;Kurzbezeichnung;Bezeichnung
          string[] split = sachkonto.KONTO.Split('.');
          // A converted number such as "1020.5" gives main account "1020" and sub-account "5". The
          // sub-account receives the label, and the main account's names are cleared.
          if (split.Length > 1)
          {
            sachkonto.KONTO = split[0];
            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split[1], sachkonto.BEZEICHNUNG, split[0]);
            sachkonto.KURZBEZ = "";
            sachkonto.BEZEICHNUNG = "";
          }

          Double buff;
          // Numbers are only widened by Sachkonto_Nummern_Erweitern when KONTO parses as a number.
          if (Double.TryParse(sachkonto.KONTO, out buff))
          {
            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
          }

          // Only an upper bound is checked; there is no lower limit.
          if (Convert.ToInt64(sachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
          {
            continue;
          }

          thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

          // A sub-account is kept only when marked "UK"; otherwise only the main account is
          // stored.
          if (unterkonto.SATZARTUKTO == "UK")
          {
            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
          }
        }
        catch (Exception exc2)
        {
          if (sachkonto.ErrorResult(exc2, fieldcount).ToString() == "OK") { continue; }
          else { return; }
        }
      }

      pathCsv.Clear();
      try
      {
        // OrderBy is lazy, so a non-numeric KONTO throws at ToList. The message is shown, and both
        // lists then stay unsorted, because the sub-account sort is skipped too.
        var sortSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
        thirdPartyProvidersImport.ListeStammSachkonten = sortSachkonten.ToList();

        var sortUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
        thirdPartyProvidersImport.ListeStammUnterkonten = sortUnterkonten.ToList();
      }
      catch (Exception exc3)
      {
        MessageBox.Show(exc3.Message, "Hinweis Sortieren Sachkonten");
      }
    }
    /// <summary>
    /// Turns every booking row into a Buchung with amount, account type and counter account,
    /// skipping marker rows, skip-listed accounts and zero amounts.
    /// </summary>
    void Kontenblaetter(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      List<string[]> pathCsv = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
      int fieldcount = 0;
      foreach (var Field in pathCsv)
      {
        fieldcount += 1;
        Buchung buchung = new Buchung();
        Unterkonto unterkonto = new Unterkonto();

        try
        {
          buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
          buchung.BUCHUNGSKREIS = 0;
          // The voucher date is in column 7 and is parsed with DateTime.Parse under the current
          // culture.
          buchung.BELEGDATUM = Field[7].Replace("\"", "");

          // Clamps the posting date into the fiscal year: a voucher date after Wj_Ende is posted
          // on Wj_Ende, one before Wj_Beginn on Wj_Beginn, and any other on its own date.
          if (DateTime.Parse(buchung.BELEGDATUM) > DateTime.Parse(faktoren.Wj_Ende))
          {
            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          }
          else if (DateTime.Parse(buchung.BELEGDATUM) < DateTime.Parse(faktoren.Wj_Beginn))
          {
            buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          }
          else
          {
            buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
          }
          // Fiscal month and calendar month and year are all derived from the clamped posting
          // date.
          buchung.WjMonat = Convert.ToInt32(faktoren.ErmittelnWirtschaftJahresMonat(Convert.ToString(faktoren.Wj_Beginn), Convert.ToString(buchung.BUCHUNGSDATUMTAG)));
          buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
          buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

          // Rows with "A", "G", "I" or "P" in column 0 or column 2 are skipped; these checks come
          // after the date parsing, so a bad date still goes to ErrorResult for such rows.
          string aa = Field[0].Replace("\"", "");
          if (aa == "A") { continue; }
          if (aa == "G") { continue; }
          if (aa == "I") { continue; }
          if (aa == "P") { continue; }

          string bb = Field[2].Replace("\"", "");
          if (bb == "A") { continue; }
          if (bb == "G") { continue; }
          if (bb == "I") { continue; }
          if (bb == "P") { continue; }


          buchung.AltKonto = Field[1].Replace("\"", ""); /*2*/
          double d;
          if (double.TryParse(buchung.AltKonto, out d))
          {
            buchung.AltKonto = d.ToString();
          }


          // The skip-list check uses the account without leading zeros when it is numeric,
          // otherwise the raw text.
          bool bSkipCheck = false;
          double number;
          if (double.TryParse(buchung.AltKonto, out number))
          {
            bSkipCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
          }
          else
          {
            bSkipCheck = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
          }

          if (bSkipCheck == true)
          {
            continue;
          }

          // Ermitteln_Konto decides the new account and can mark the booking as rejected; rejected
          // bookings go to the static hint list instead of the result.
          buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
          if (buchung.Abgelehnt)
          {
            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
            continue;
          }

          buchung.AltGegenkonto = Field[3].Replace("\"", ""); /*3*/

          //Sondersituation: 0000 -> Saldenvortragskonto
          if (buchung.AltGegenkonto == "0000")
          {
            buchung.AltGegenkonto = faktoren.Alt_Skr_Sv_Sach.ToString();
          }
          // A split marker is replaced by the clearing account number.
          if (buchung.AltGegenkonto == "Splitt")
          {
            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
          }

          // Free field 1 keeps the counter account after the "0000" and split substitutions but
          // before the "EB" substitution below.
          buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

          buchung.BU_FREIESFELD2 = Field[11].Replace("\"", "");
          buchung.BU_FREIESFELD3 = Field[12].Replace("\"", "");

          buchung.BELEGNR = Field[6].Replace("\"", "");
          buchung.BUCHUNGSTEXT = Field[14].Replace("\"", "");
          // Amounts are parsed with the current culture. BETRAG is debit minus credit rounded to
          // two places, for example 100 and 0 give 100, and 0 and 250.5 give -250.5; a result of 0
          // is skipped.
          buchung.BetragSoll = Convert.ToDouble(Field[8].Replace("\"", ""));
          buchung.BetragHaben = Convert.ToDouble(Field[9].Replace("\"", ""));
          buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben,2);
          if (buchung.BETRAG == 0)
          {
            continue;
          }

          // The type is chosen from the old account times the multiplier: customer range gives
          // "D", supplier range "K", anything else "S". For example 10001 times 10 is 100010,
          // which is tested against the customer range first. A non-integer AltKonto throws here.
          if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren &
              (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
          {
            buchung.TypKonto = "D";
          }
          else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Kreditoren &
                   (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Kreditoren)
          {
            buchung.TypKonto = "K";
          }
          else
          {
            buchung.TypKonto = "S";
          }

          // A booking text starting with "EB" always sends the counter side to Alt_Skr_Sv_Sach.
          if (buchung.BUCHUNGSTEXT.StartsWith("EB"))
          {
            buchung.AltGegenkonto = faktoren.Alt_Skr_Sv_Sach.ToString();
          }

          // The counter account must be an integer at this point; any other value throws, and the
          // row goes to ErrorResult.
          buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);

          thirdPartyProvidersImport.ListeBuchung.Add(buchung);
        }
        catch (Exception exc2)
        {
          // An "OK" answer skips the row; any other answer ends the booking import, and pathCsv is
          // then not cleared.
          if (buchung.ErrorResult(exc2, fieldcount).ToString() == "OK") { continue; }
          else { return; }
        }
      }

      pathCsv.Clear();
    }
  }
}
