/*
 * Detects this accounting export by its file names, reads the client record from firmen.csv, and
 * turns the exported CSV files into the lists of a ThirdPartyProvidersImport. DatenEinlesen is the
 * entry point for conversion: it collects the lines of every known CSV below faktoren.Path_Import
 * and hands them, in a fixed order, to one method per file. Each of those methods splits rows with
 * TextFieldParser, maps account numbers through kontenrahmen_Alt and appends objects to the import
 * lists. faktoren.Aufbereitung_Buchungssatz decides whether postings come from buchungen.csv or
 * are built from the balance lists as opening and monthly postings. Rejected accounts go to static
 * hint lists on the ThirdPartyProvidersImport type, and each row error goes to the object's
 * ErrorResult, whose answer decides between skipping the row and leaving the method.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
  class Brzbau : IThirdPartyProvider
  {
    #region Eigenschaften

    /// <summary>
    /// Always "Verrechnungskonto"; the balance-derived postings below use
    /// faktoren.Neu_Skr_VerrechnungsKonto as their contra account.
    /// </summary>
    public string Aufbereitungsart
    {
      get { return "Verrechnungskonto"; }
    }

    public bool Automatically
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
      get { return true; }
    }

    public bool Steuerschluessel_Verwaltung
    {
      get { return false; }
    }

    /// <summary>
    /// Windows-1252 code page, passed to every File.ReadAllLines call in this class, so changing it
    /// changes how all export files and the client file are decoded.
    /// </summary>
    public System.Text.Encoding encoding { get; set; } =
System.Text.Encoding.GetEncoding(1252);

    /// <summary>
    /// The chk_ pairs are fixed UI switches: asset accounting and open-item lists are off and
    /// locked, client data is on but locked, and general accounts, customers, suppliers, postings
    /// and balance lists are on and can be switched by the user.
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
    /// The only UI switch here with a setter; it starts enabled.
    /// </summary>
    public bool cbx_Aufbereitung_Enabled { get; set; } = true;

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
    /// Prefix handling is fixed off: both prefix modes are unchecked and locked, and both prefix
    /// values are 0.
    /// </summary>
    public bool Praefix_Freischalten
    {
      get { return false; }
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
      get { return false; }
    }
    public int Praefix_Txt_Debitoren_Value
    {
      get { return 0; }
    }
    public int Praefix_Txt_Kreditoren_Value
    {
      get { return 0; }
    }
    #endregion

    #region Automatische Erkennung

    //Name der klasse = dll Datei ohne Endung
    public string NameDerKlasse
    {
      // Object.ToString is not overridden here, so this yields the full type name, e.g.
      // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Brzbau"; callers take
      // Split('.').Last() to get "Brzbau".
      get { return this.ToString(); }
    }

    //CanConvert gehört zur Automatik
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
      // Automatic detection needs all three of these file names; the account and customer files
      // are not required for a match.
      var ExportDatei_Firmendaten = "firmen.csv";
      var ExportDatei_Buchungen = "buchungen.csv";
      var ExportDatei_Saldenliste = "sachkontenjahresverkehrszahlen.csv";

      bool Datei_Firmendaten = false;
      bool Datei_Buchungen = false;
      bool Datei_Saldenliste = false;

      // FileInfo.Name drops the folder, so a match counts wherever the file lies, and ToLower
      // makes "Firmen.CSV" match as well.
      foreach (var fileInfo in FremdanbieterInfos)
      {
        var fi = new FileInfo(fileInfo);

        if (fi.Name.ToLower().Equals(ExportDatei_Firmendaten))
        {
          Datei_Firmendaten = true;
        }

        if (fi.Name.ToLower().Equals(ExportDatei_Buchungen))
        {
          Datei_Buchungen = true;
        }

        if (fi.Name.ToLower().Equals(ExportDatei_Saldenliste))
        {
          Datei_Saldenliste = true;
        }
      }

      // One missing file, or an empty input, returns false; duplicates of a name change nothing
      // because each flag is only ever set to true.
      if (Datei_Buchungen && Datei_Firmendaten && Datei_Saldenliste)
      {
        return (true);
      }

      return (false);
    }
    #endregion

    #region Standardmethoden

    //PopulateThirdPartyProvidersCheckUpDat benötigt die Liste
    public List<string> EmbeddedProvider()
    {
      // The provider names this class answers for; SetControls compares against this list.
      return new List<string> { "BRZ-Bau" };
    }
    /// <summary>
    /// Returns true only when ProviderName equals a listed name exactly, including case; any other
    /// name, or null, gives false.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
      bool Embedded = false;
      var embeddedList = EmbeddedProvider();
      foreach (var EmbeddedProvider in embeddedList)
      {
        if (EmbeddedProvider == ProviderName)
        {
          Embedded = true;
          break;
        }
      }

      return Embedded;
    }

    /// <summary>
    /// Builds a single-entry client list for the chosen period folder: the record is filled from
    /// firmen.csv, or stays empty with Result false when the check or the file count fails, and is
    /// then completed from any saved dtb_mandant2.csv.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
      #region Dim und Globale Variable

      Analyse analyse = new Analyse();
      var MandantenstammListe = new List<Mandantenstamm>();

      FileInfo datei;
      string strDateiOriginalFull = "";
      var ListeOriginalFibu = new List<string>();

      var Mandantenstamm = new Mandantenstamm();

      #endregion

      // Only the "manuell" mode runs the manual check, which sets Mandantenstamm.Result; every
      // other mode is taken as already detected and marked successful.
      if (ErkennungArt == "manuell")
      {
        analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
      }
      else
      {
        Mandantenstamm.Result = true;
      }

      // A failed check returns early only when ErrorResult answers "OK"; on any other answer the
      // record, still with Result false, falls through to the saved-year lookup below.
      if (!Mandantenstamm.Result)
      {
        if (analyse.ErrorResult(ProviderName).ToString() == "OK")
        {
          Mandantenstamm.Mandantennummer = string.Empty;
          MandantenstammListe.Add(Mandantenstamm);
          return (MandantenstammListe);
        }
      }
      else
      {
        #region Mandantendatei in Dictionary laden
        //Zählen der Firmendateien
        var AnzahlDateien = new List<string>();

        // The search runs through all subfolders, so one firmen.csv per fiscal year found below
        // PathZeitraum counts separately.
        AnzahlDateien = (Directory.EnumerateFiles(PathZeitraum, "firmen.csv".ToLower(), SearchOption.AllDirectories).ToList());

        // Two or more firmen.csv files mean more than one year was chosen; the user is told the
        // count and the returned record has an empty number and Result false, so no client file is
        // read.
        if (AnzahlDateien.Count > 1)
        {
          var Error = (Mandantenstamm.Error_AnzahlJahre_Result(AnzahlDateien.Count, this.NameDerKlasse.Split('.').Last())).ToString();

          AnzahlDateien.Clear();

          Mandantenstamm.Mandantennummer = string.Empty;
          Mandantenstamm.Result = false;
          MandantenstammListe.Add(Mandantenstamm);
          return (MandantenstammListe);
        }

        try
        {
          // After the check above this loop runs at most once.
          foreach (var CsvdateienMandant in Directory.EnumerateFiles(PathZeitraum, "firmen.csv".ToLower(), SearchOption.AllDirectories))
          {
            datei = new FileInfo(CsvdateienMandant);

            var strDateiNavigator = datei.Name.ToLower();

            strDateiOriginalFull = datei.FullName;

            try
            {
              // The whole file is read at once; a locked or unreadable file lands in the catch
              // below with the record left as it was.
              ListeOriginalFibu = File.ReadAllLines(strDateiOriginalFull, encoding).ToList();

              // Every line overwrites the same record, so with several lines the last one wins;
              // the file is read without a header row.
              for (int i = 0; i < ListeOriginalFibu.Count; i++)
              {
                string[] line = ListeOriginalFibu[i].Split(';');

                // Column 0 goes through Int64 to drop quotes and leading zeros, e.g. "\"0042\""
                // becomes "42"; a non-numeric value throws and ends the reading with a message.
                Mandantenstamm.Mandantennummer = Convert.ToInt64(line[0].Replace("\"", "")).ToString();
                Mandantenstamm.Name1 = line[1].Replace("\"", "");
                Mandantenstamm.Kurzbezeichnung = line[1].Replace("\"", "");
                Mandantenstamm.Ort = line[3].Replace("\"", "");
                Mandantenstamm.PathOriginalFibu = datei.DirectoryName;
                Mandantenstamm.Provider = this.NameDerKlasse.Split('.').Last();
              }
            }
            catch (Exception ex)
            {
              // Parse errors only show a message; the record keeps the fields set so far and is
              // still returned.
              MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
          }
        }
        catch (Exception ex)
        {
          // Covers errors from enumerating the folder itself, such as a missing PathZeitraum.
          MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
        #endregion
      }

      #region bereits gespeichertes Wirtschaftsjahr ermitteln

      var ListeMandantDat = new List<string>();

      // A dtb_mandant2.csv anywhere below the period folder marks a year that was already saved;
      // its data is merged into the same record.
      ListeMandantDat = (Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList());

      if (ListeMandantDat.Count > 0)
      {
        Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, ListeMandantDat); 
      }

      #endregion

      // Both successful and failed paths that reach here return exactly one record.
      MandantenstammListe.Add(Mandantenstamm);
      return (MandantenstammListe);
    }

    /// <summary>
    /// Entry point of the conversion: reads every expected export file found below
    /// faktoren.Path_Import, then fills thirdPartyProvidersImport through the per-file methods.
    /// Files whose checkbox in faktoren is off are never read and pass an empty list on.
    /// </summary>
    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
      Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
      FileInfo datei;

      var OriginalSachkonten = new List<string>();
      var OriginalDebitoren = new List<string>();
      var OriginalKreditoren = new List<string>();
      var OriginalBuchungen = new List<string>();
      var OriginalSaldenlisteSachonten = new List<string>();
      var OriginalSaldenlistePersonenkonten = new List<string>();

      var OriginalSachkontenFile = string.Empty;
      var OriginalDebitorenFile = string.Empty;
      var OriginalKreditorenFile = string.Empty;
      var OriginalBuchungenFile = string.Empty;
      var OriginalSaldenlisteSachontenFile = string.Empty;
      var OriginalSaldenlistePersonenkontenFile = string.Empty;

      #region Originale einlesen
      // Subfolders are searched too; if the same file name occurs twice, the later file found
      // replaces the earlier one's lines.
      foreach (var file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
      {
        datei = new FileInfo(file);

        var strDateiNavigator = datei.Name.ToLower();

        // Matching is by exact lower-case file name; any other CSV in the folder is ignored.
        if (strDateiNavigator.Equals("sachkonten.csv"))
        {
          if (faktoren.Chk_Sachkonten)
          {
            OriginalSachkontenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalSachkonten = File.ReadAllLines(OriginalSachkontenFile, encoding).ToList();
            }
            catch (Exception)
            {
              // A read failure only shows a message; the list stays empty and the matching method
              // below then adds nothing.
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Sachkonten",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }

        if (strDateiNavigator.Equals("debitoren.csv"))
        {
          if (faktoren.Chk_Debitoren)
          {
            OriginalDebitorenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalDebitoren = File.ReadAllLines(OriginalDebitorenFile, encoding).ToList();
            }
            catch (Exception)
            {
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Debitoren",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }

        if (strDateiNavigator.Equals("kreditoren.csv"))
        {
          if (faktoren.Chk_Kreditoren)
          {
            OriginalKreditorenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalKreditoren = File.ReadAllLines(OriginalKreditorenFile, encoding).ToList();
            }
            catch (Exception)
            {
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Kreditoren",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }

        if (strDateiNavigator.Equals("buchungen.csv"))
        {
          if (faktoren.Chk_Buchungen)
          {
            OriginalBuchungenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalBuchungen = File.ReadAllLines(OriginalBuchungenFile, encoding).ToList();
            }
            catch (Exception)
            {
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Import Buchungen",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }

        // Both balance-list files hang on Chk_Saldenlisten; they feed the balance lists and, in
        // mode 1, the derived postings too.
        if (strDateiNavigator.Equals("sachkontenjahresverkehrszahlen.csv"))
        {
          if (faktoren.Chk_Saldenlisten)
          {
            OriginalSaldenlisteSachontenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalSaldenlisteSachonten = File.ReadAllLines(OriginalSaldenlisteSachontenFile, encoding).ToList();
            }
            catch (Exception)
            {
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Sachkonten",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }

        if (strDateiNavigator.Equals("personenkontenverkehrszahlen.csv"))
        {
          if (faktoren.Chk_Saldenlisten)
          {
            OriginalSaldenlistePersonenkontenFile = datei.FullName;
            //Dateiöffnen

            try
            {
              OriginalSaldenlistePersonenkonten =
                File.ReadAllLines(OriginalSaldenlistePersonenkontenFile, encoding).ToList();
            }
            catch (Exception)
            {
              MessageBox.Show("Datei im Zugriff. Bitte schließen", "Hinweis Saldenliste Personen",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
        }
      }
      #endregion

      #region Abarbeitung Sachkonten, Debitoren, Kreditoren, Buchungen, Saldenliste

      // Master data comes first, then postings, then balances; each method only appends to or
      // re-sorts its own lists on the import object.
      Sachkonten(OriginalSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

      Debitoren(OriginalDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

      Kreditoren(OriginalKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

      // Mode 0 converts single postings from buchungen.csv; mode 1 builds opening and monthly
      // postings from the two balance lists instead; any other value creates no postings at all.
      if (faktoren.Aufbereitung_Buchungssatz == 0)
      {
        Buchungen(OriginalBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
      else
      if (faktoren.Aufbereitung_Buchungssatz == 1)
      {
        Buchungen_SaldenlisteSachkonten(OriginalSaldenlisteSachonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        Buchungen_SaldenlistePersonen(OriginalSaldenlistePersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }

      // Balance lists are converted in every mode; with Chk_Saldenlisten off their input is empty
      // and only the final sort runs.
      SaldenlisteSachkonten(OriginalSaldenlisteSachonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

      SaldenlistePersonen(OriginalSaldenlistePersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      #endregion
    }
    #endregion


    #region Stammdaten
    /// <summary>
    /// Turns each customer row into a Personenkonto of type "D" with a converted, optionally
    /// multiplied account number, then sorts the list by that number. Rows whose number cannot be
    /// converted or falls outside the new customer range go to the static hint list instead.
    /// </summary>
    private void Debitoren(List<string> listeOriginalDebitoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // The loop stops at Count - 2, so the file's last line is never read; with one line or none
      // nothing is added.
      for (int i = 0; i < listeOriginalDebitoren.Count - 1; i++)
      {
        var StammDebitoren = new Personenkonto();

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          // First pass honours quoted fields; if that throws on a malformed quote, the second pass
          // splits the raw line again with quotes kept as text, which is why every field is later
          // stripped of quote characters.
          inParameter = new StringReader(listeOriginalDebitoren[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          // An exception in this fallback is not caught in this method and leaves DatenEinlesen.
          inParameter = new StringReader(listeOriginalDebitoren[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion
        try
        {
          // Master records are dated at the start of the fiscal year and carry the new client
          // number.
          StammDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          StammDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
          // Column 1 holds the old customer number; a missing column throws here and goes to the
          // catch below.
          StammDebitoren.AltKonto = LinesArray[1].Replace("\"", "");

          double out_altkonto;
          // A numeric value is rewritten through double to drop leading zeros, e.g. "010001"
          // becomes "10001"; non-numeric numbers are passed on as they are.
          if (double.TryParse(StammDebitoren.AltKonto, out out_altkonto))
          {
            StammDebitoren.AltKonto = out_altkonto.ToString();
          }

          // The old chart maps the number; with KrWechselAktiv the mapping follows the chart
          // change set up in kontenrahmen_Alt.
          StammDebitoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammDebitoren.AltKonto, faktoren.KrWechselAktiv);

          #region Kontonummer prüfen
          double out_stellenZahl;
          // A non-numeric result means the number could not be mapped: without a chart change the
          // record is flagged Abgelehnt and listed for review, with a chart change it is dropped
          // without a note.
          if (!double.TryParse(StammDebitoren.KONTO, out out_stellenZahl))
          {
            if (!faktoren.KrWechselAktiv)
            {
              StammDebitoren.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
              continue;
            }
            else
            {
              if (faktoren.KrWechselAktiv)
              {
                continue;
              }
            }
          }
          #endregion

          #region Multiplikation

          // A multiplier of 0 or 1 leaves the number as it is; e.g. 10001 with multiplier 10
          // becomes 100010.
          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            StammDebitoren.KONTO =
              Convert.ToString(Convert.ToInt64(StammDebitoren.KONTO) * faktoren.Multiplikator_Personenkonten);
          }

          #endregion

          #region Zahl des alten Kontos außerhalb des neuen Kontenintervalls

          // The multiplied number must lie within Neu_Skr_Von_Debitoren..Neu_Skr_Bis_Debitoren,
          // both ends included.
          if ((Convert.ToInt64(StammDebitoren.KONTO) < faktoren.Neu_Skr_Von_Debitoren) ||
              (Convert.ToInt64(StammDebitoren.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
          {
            // The user decides: OK lists this record and goes on, any other answer ends the method
            // at once and skips the final sort.
            if (StammDebitoren.Error_Multiplizieren("Debitoren") == DialogResult.OK)
            {
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammDebitoren);
              continue;
            }
            else
            {
              return;
            }
          }

          #endregion

          // Column 6 fills short name and both name fields alike.
          StammDebitoren.KURZBEZ = LinesArray[6].Replace("\"", "");
          StammDebitoren.BEZEICHNUNG = LinesArray[6].Replace("\"", "");
          StammDebitoren.BEZEICHNUNG2 = LinesArray[6].Replace("\"", "");
          StammDebitoren.TypKonto = "D";

          thirdPartyProvidersImport.ListeStammDebitoren.Add(StammDebitoren);
        }
        catch (Exception ex)
        {
          // Any row error, e.g. too few columns, asks the user: "OK" skips the row, any other
          // answer leaves the method without sorting.
          if (StammDebitoren.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }
      //Liste sortieren
      var ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
      // Sorting parses every KONTO as Int64, including records that were already in the list
      // before this call.
      thirdPartyProvidersImport.ListeStammDebitoren = ListeStammDebitoren.ToList();
    }

    /// <summary>
    /// Same flow as Debitoren for supplier rows: type "K", range
    /// Neu_Skr_Von_Kreditoren..Neu_Skr_Bis_Kreditoren, and the name taken from a different column.
    /// </summary>
    private void Kreditoren(List<string> listeOriginalKreditoren, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      for (int i = 0; i < listeOriginalKreditoren.Count - 1; i++)
      {
        var StammKreditoren = new Personenkonto();

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalKreditoren[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalKreditoren[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          StammKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          StammKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
          StammKreditoren.AltKonto = LinesArray[1].Replace("\"", "");

          double out_altkonto;
          if (double.TryParse(StammKreditoren.AltKonto, out out_altkonto))
          {
            StammKreditoren.AltKonto = out_altkonto.ToString();
          }

          StammKreditoren.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(StammKreditoren.AltKonto, faktoren.KrWechselAktiv);

          #region Kontonummer prüfen
          double out_stellenZahl;
          // Non-numeric result: listed as Abgelehnt only without a chart change, otherwise dropped
          // silently.
          if (!double.TryParse(StammKreditoren.KONTO, out out_stellenZahl))
          {
            if (!faktoren.KrWechselAktiv)
            {
              StammKreditoren.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
              continue;
            }
            else
            {
              if (faktoren.KrWechselAktiv)
              {
                continue;
              }
            }
          }
          #endregion

          #region Multiplikation

          // Same multiplier as for customers, e.g. 70001 × 10 gives 700010.
          if (faktoren.Multiplikator_Personenkonten > 1)
          {
            StammKreditoren.KONTO =
              Convert.ToString(Convert.ToInt64(StammKreditoren.KONTO) * faktoren.Multiplikator_Personenkonten);
          }

          #endregion

          #region Zahl des alten Kontos außerhalb des neuen Kontenintervalls

          // Outside the new supplier range the user chooses between listing the record and
          // stopping the method.
          if ((Convert.ToInt64(StammKreditoren.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) ||
              (Convert.ToInt64(StammKreditoren.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
          {
            if (StammKreditoren.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
            {
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(StammKreditoren);
              continue;
            }
            else
            {
              return;
            }
          }

          #endregion

          // Suppliers take their name from column 8, unlike customers.
          StammKreditoren.KURZBEZ = LinesArray[8].Replace("\"", "");
          StammKreditoren.BEZEICHNUNG = LinesArray[8].Replace("\"", "");
          StammKreditoren.BEZEICHNUNG2 = LinesArray[8].Replace("\"", "");
          StammKreditoren.TypKonto = "K";

          thirdPartyProvidersImport.ListeStammKreditoren.Add(StammKreditoren);
        }
        catch (Exception ex)
        {
          // "OK" skips the row; any other answer leaves the method without the sort below.
          if (StammKreditoren.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }
      //Liste sortieren
      var ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
      // Sorted by numeric KONTO, which every record kept here has.
      thirdPartyProvidersImport.ListeStammKreditoren = ListeStammKreditoren.ToList();
    }

    /// <summary>
    /// Converts general-account rows into Sachkonto records of type "S", splits dotted numbers into
    /// main account and Unterkonto, widens numbers via Sachkonto_Nummern_Erweitern and drops
    /// accounts above Neu_Skr_Bis_Sachkonten.
    /// </summary>
    private void Sachkonten(List<string> listeOriginalSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // As in the other readers, the last line of the list is not processed.
      for (int i = 0; i < listeOriginalSachkonten.Count - 1; i++)
      {
        var StammSachkonten = new Sachkonto();
        var Unterkonto = new Unterkonto();

        string[] LinesArray;

        #region Trennzeichenzerlegung

        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          StammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          StammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
          StammSachkonten.AltKonto = LinesArray[1].Replace("\"", "");

          double out_altkonto;
          if (double.TryParse(StammSachkonten.AltKonto, out out_altkonto))
          {
            StammSachkonten.AltKonto = out_altkonto.ToString();
          }

          // Mapping through the old chart may return a dotted number, which the sub-account step
          // below splits.
          StammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(StammSachkonten.AltKonto, faktoren.KrWechselAktiv);

          #region Kontonummer prüfen
          double out_stellenZahl;
          // A non-numeric mapped number is only listed, as Abgelehnt, when no chart change is
          // active; with a chart change it is dropped.
          if (!double.TryParse(StammSachkonten.KONTO, out out_stellenZahl))
          {
            if (!faktoren.KrWechselAktiv)
            {
              StammSachkonten.Abgelehnt = true;
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(StammSachkonten);
              continue;
            }
            else
            {
              if (faktoren.KrWechselAktiv)
              {
                continue;
              }
            }
          }
          #endregion

          // Column 2 holds the account name.
          StammSachkonten.KURZBEZ = LinesArray[2].Replace("\"", "");
          StammSachkonten.BEZEICHNUNG = LinesArray[2].Replace("\"", "");

          #region Unterkonten

          // A dotted number splits into main account and sub-account, e.g. "4400.01" gives KONTO
          // "4400" and sub-account "01"; the name goes to the sub-account and the main account's
          // name is cleared.
          var strings = StammSachkonten.KONTO.Split('.');
          if (strings.Length > 1)
          {
            StammSachkonten.KONTO = strings[0];

            Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, strings[1],
              StammSachkonten.BEZEICHNUNG, strings[0]);

            StammSachkonten.KURZBEZ = "";
            StammSachkonten.BEZEICHNUNG = "";
          }

          #endregion

          #region Nummerierung erweitern

          // Only numeric numbers are widened; the numeric conversion below still throws for
          // anything else and sends the row to the catch.
          double out_sachkonto;
          if (double.TryParse(StammSachkonten.KONTO, out out_sachkonto))
          {
            StammSachkonten.Sachkonto_Nummern_Erweitern(StammSachkonten, faktoren);
          }
          #endregion

          #region Sachkont Grenze berücksichtigen

          // Accounts above the new general-account limit are dropped without a note; there is no
          // lower limit.
          if (Convert.ToInt64(StammSachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
          {
            continue;
          }

          #endregion

          StammSachkonten.TypKonto = "S";

          // The main account is added even when the row was a sub-account, so the same KONTO can
          // appear several times.
          thirdPartyProvidersImport.ListeStammSachkonten.Add(StammSachkonten);

          // The sub-account is stored only when it reports SATZARTUKTO "UK"; a row without a dot
          // leaves the fresh Unterkonto as it was.
          if (Unterkonto.SATZARTUKTO == "UK")
          {
            thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
          }
        }
        catch (Exception ex)
        {
          // "OK" skips the row; any other answer leaves the loop.
          if (StammSachkonten.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }

          break;
        }

        //Liste sortieren
        var ListeStammSachkonten =
          thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
        // This sort sits inside the loop and runs after each row that reaches the end of the try
        // block.
        thirdPartyProvidersImport.ListeStammSachkonten = ListeStammSachkonten.ToList();

        #region Unterkonten sortieren

        // A sub-account KONTO that cannot be parsed as Int64 only shows a message; the list then
        // keeps its previous order.
        try
        {
          var ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto =>
            Convert.ToInt64(StammUnterkonto.KONTO));
          thirdPartyProvidersImport.ListeStammUnterkonten = ListeStammUnterkonten.ToList();
        }
        catch (Exception ex)
        {
          MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
        }

        #endregion
      }
    }
    #endregion

    #region Buchungen
    /// <summary>
    /// Turns each row of buchungen.csv into a Buchung: dates it in the month of the export's
    /// posting date, maps the account, replaces two fixed accounts by the value of column 15, signs
    /// the amount by debit/credit and marks postings touching the Neu_Skr_Sv_* accounts with key
    /// "7", all others "4".
    /// </summary>
    private void Buchungen(List<string> listeOriginalbuchungen, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // The last line of the file is not read.
      for (int i = 0; i < listeOriginalbuchungen.Count - 1; i++)
      {
        var Buchung = new Buchung();
        var Unterkonto = new Unterkonto();

        string[] Lines;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalbuchungen[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          // Postings are split without quote handling in both passes, so quotes stay in the fields
          // and are stripped one by one below.
          oColumn.HasFieldsEnclosedInQuotes = false;

          Lines = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalbuchungen[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          Lines = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          /*
              *Neues Ausgabeformat 
              0	Buchungsnummer
              1	Bu Freies Feld 1
              2	Sachkontonummer
              3	Vorzeichen
              4	Buchungsschlüssel 
              5	Gegenkontonummer
              6	Steuerbetragsfeld (Umsatzsteuer)
              7	Buchungsdatum
              8	Gegenseitenschlüssel
              9	Betrag
              10	Bu Sonderschlüssel (Kostenstelle)
              11	Bu Freies Feld 2 (Kostenstellenbeschreibung)
              12	Buchungstext
              13	Kostmengen
              14	Umsatzsteuer_Schlüssel
              15	Gegenbuchungskennzeichen (Kostenträger)
              16	Interne Belegnummer (Beleg1-Feld (Freies Beleg-Feld))
              17	Gegenseitenschlüssel (Beleg2-Feld)
              18	Bu Freies Feld 3
              19	Rechnungsnummer 
              20	Belegdatum
              21	Skonto
              22	Fremdwährungsbetrag (WAEHRUNGSID)
              */

          Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
          // Column 0 also serves as provisional document number until column 16 replaces it
          // further down.
          Buchung.Buchungssatznummer = Lines[0].Replace("\"", "");

          Buchung.BELEGNR = Lines[0].Replace("\"", "");
          // Only the month of the export's posting date is used; day and year come from
          // faktoren.BuchungsMonat, which turns that month into a date of the target fiscal year.
          Buchung.WjMonat = DateTime.Parse(Lines[7].Replace("\"", "")).Month;
          Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
          Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
          Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
          // The document date is set to that posting date, not to column 20, so
          // BelegdatumsPruefung_mit_BuchungsdatumTag checks the derived date.
          Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
          Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchung.BELEGDATUM), faktoren);

          // Column 2 holds the old account number of the posting.
          Buchung.AltKonto = Lines[2].Replace("\"", "");

          double out_altkonto;
          if (double.TryParse(Buchung.AltKonto, out out_altkonto))
          {
            Buchung.AltKonto = out_altkonto.ToString();
          }

          #region Konten aux skipKonto_Check 
          // Numeric numbers are checked in their Int64 form, others as they are; a true result
          // drops the whole posting.
          bool übergeben = false;
          double out_stellenZahl;
          if (double.TryParse(Buchung.AltKonto, out out_stellenZahl))
          {
            übergeben = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
          }
          else
          {
            übergeben = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
          }

          if (übergeben)
          {
            continue;
          }
          #endregion

          // Ermitteln_Konto maps AltKonto and may fill the Unterkonto passed in; it sets Abgelehnt
          // when no mapping exists.
          Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();

          // Rejected postings go to the static hint list and are not imported.
          if (Buchung.Abgelehnt)
          {
            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
            continue;
          }

          // Rows with an empty column 8 are dropped; its value also serves as free field 1 and as
          // the contra account below.
          if (string.IsNullOrEmpty(Lines[8].Replace("\"", "")))
          {
            continue;
          }
          // Quote characters here become spaces, not nothing, unlike most other fields.
          Buchung.AltGegenkonto = Lines[8].Replace("\"", " ");

          Buchung.BetragVorzeichen = Lines[3].Replace("\"", "");

          // The amount is parsed with the current culture; a malformed value throws and goes to
          // the catch.
          Buchung.BETRAG = Convert.ToDouble(Lines[9].Replace("\"", ""));

          // Zero amounts create no posting.
          if (Buchung.BETRAG == 0)
          {
            continue;
          }
          // "H" marks a credit, which is stored negative, e.g. 250.00 with "H" becomes -250.00;
          // any other marker keeps the sign.
          if (Buchung.BetragVorzeichen == "H")
          {
            Buchung.BETRAG = Buchung.BETRAG * -1;
          }

          // Column 10 is the cost centre; a key found in Dict_Kost1 is replaced by its mapped
          // value, and the contra cost centre always equals it.
          Buchung.KOST1 = Lines[10].Replace("\"", " ");

          if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchung.KOST1))
          {
            Buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchung.KOST1];
          }
          Buchung.GKOST1 = Buchung.KOST1;

          Buchung.BU_FREIESFELD1 = Buchung.AltGegenkonto;
          Buchung.BU_FREIESFELD2 = Lines[11].Replace("\"", "");

          Buchung.BUCHUNGSTEXT = Lines[12].Replace("\"", "").Replace(";", "-");
          Buchung.KOSTMENGE = Lines[13].Replace("\"", "");

          var KontoBk = Lines[15].Replace("\"", "");
          // Column 16 replaces the provisional document number taken from column 0.
          Buchung.BELEGNR = Lines[16].Replace("\"", "");
          Buchung.WAEHRUNGSID = Lines[22].Replace("\"", "");

          // Postings whose mapped account is 1400 or 1600 need column 15: without it they are
          // dropped, with it that value becomes the account.
          if (Buchung.KONTO == "1400" && KontoBk == "")
          {
            continue;
          }
          if (Buchung.KONTO == "1600" && KontoBk == "")
          {
            continue;
          }
          if (Buchung.KONTO == "1400")
          {
            Buchung.KONTO = KontoBk;
          }
          if (Buchung.KONTO == "1600")
          {
            Buchung.KONTO = KontoBk;
          }

          // The account type is worked out from the old number times the person-account
          // multiplier, e.g. 12345 × 1 inside the customer range gives "D"; a number in neither
          // person range becomes "S".
          if (((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren) &
              ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren))
          {
            Buchung.TypKonto = "D";
          }
          else
          if (((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Kreditoren) &
            ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Kreditoren))
          {
            Buchung.TypKonto = "K";
          }
          else
          {
            Buchung.TypKonto = "S";
          }

          // The key choice below compares GEGENKONTO, read after this call on the contra account
          // and amount.
          Buchung.KontenblattGegenkonto(Convert.ToInt64(Buchung.AltGegenkonto), Buchung.BETRAG, faktoren);

          // Key "7" with the amount copied to BetragSaldovortrag when account or contra account
          // equals one of the three Neu_Skr_Sv_* accounts; the checks run general, customer,
          // supplier, and the first match wins.
          if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
              Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
          {
            Buchung.BUCHUNGSSL = "7";
            Buchung.BetragSaldovortrag = Buchung.BETRAG;
          }
          else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
                   Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
          {
            Buchung.BUCHUNGSSL = "7";
            Buchung.BetragSaldovortrag = Buchung.BETRAG;
          }

          else if (Convert.ToInt64(Buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
                   Convert.ToInt64(Buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
          {
            Buchung.BUCHUNGSSL = "7";
            Buchung.BetragSaldovortrag = Buchung.BETRAG;
          }
          else
          {
            // Every other posting gets key "4".
            Buchung.BUCHUNGSSL = "4";
          }

          thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
        }
        catch (Exception ex)
        {
          // "OK" skips the row; any other answer ends the loop, keeping the postings added so far.
          if (Buchung.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            break;
          }
        }
      }
    }

    //Buchung_SaldenlisteSachkonten
    private void Buchungen_SaldenlisteSachkonten(List<string> listeOriginalSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // Builds postings from the general-account balance list, mode 1 only: for each row of the
      // target client and fiscal year, up to three postings are made from the opening balance, the
      // debit total and the credit total. Zero amounts make no posting.
      for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count - 1; i++)
      {
        var Saldo = new Saldo();
        var Buchung = new Buchung();
        var Unterkonto = new Unterkonto();

        // The company code stays 0 for every posting built here.
        int BuKr = 0;

        string bkKonto = string.Empty;
        string bkDestKonto = string.Empty;
        string ukontonummer = string.Empty;

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          // Column 0 is the client number, column 1 a date whose year must equal the year of
          // faktoren.Wj_Beginn; other rows are passed over without a message.
          var MandantenNummer = Convert.ToInt64(LinesArray[0].Replace("\"", ""));

          var WirtschaftsJahr = DateTime.Parse(LinesArray[1].Replace("\"", "")).Year.ToString();

          if (Convert.ToInt64(MandantenNummer) == faktoren.Mandant_Nummer_Neu)
          {
            if (WirtschaftsJahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
            {
              //AltKonto der Saldenliste
              Buchung.AltKonto = LinesArray[2].Replace("\"", string.Empty);

              double out_altkonto;
              if (double.TryParse(Buchung.AltKonto, out out_altkonto))
              {
                Buchung.AltKonto = out_altkonto.ToString();
              }

              #region Konten aus skipKonto_Check 
              // Accounts matched by the skip list produce none of the three postings.
              bool übergeben = false;
              double out_stellenZahl;
              if (double.TryParse(Buchung.AltKonto, out out_stellenZahl))
              {
                übergeben = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
              }
              else
              {
                übergeben = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
              }

              if (übergeben)
              {
                continue;
              }
              #endregion

              //Konto der Buchung
              Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();

              #region Fehlerbehandlung und abbruch bei Buchung abgelehnt
              // Rejected accounts are listed once and produce no postings.
              if (Buchung.Abgelehnt)
              {
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                continue;
              }
              #endregion

              // Account data is saved because each posting below replaces Buchung with a fresh
              // instance.
              bkKonto = Buchung.AltKonto;
              bkDestKonto = Buchung.KONTO;
              ukontonummer = Buchung.UKONTO_KONTO;

              // Rows whose mapped account is itself one of the Neu_Skr_Sv_* accounts are skipped,
              // so none of these accounts ends up posted against itself.
              if ((Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()) ||
                (Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()) ||
                (Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()))
              {
                continue;
              }
              #region EB-Buchung           U20150416

              //EbSaldo = Eb-Betrag
              Saldo.EbSaldo = Convert.ToDouble(LinesArray[5].Replace("\"", ""));

              // Column 5: a non-zero opening balance becomes a key "7" posting in fiscal month 1
              // with its sign kept.
              if (Saldo.EbSaldo != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "7";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;
                // The contra account follows the old number's range: within the general-account
                // limit (after the general multiplier) Neu_Skr_Sv_Sach, else within the customer
                // range Neu_Skr_Sv_Deb, else Neu_Skr_Sv_Kred.
                if ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <=
                    faktoren.Neu_Skr_Bis_Sachkonten)
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                }
                else if ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >=
                          faktoren.Neu_Skr_Von_Debitoren &&
                          (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <=
                          faktoren.Neu_Skr_Bis_Debitoren)
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                }
                else
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                }
                Buchung.BETRAG = Saldo.EbSaldo;
                Buchung.WjMonat = 1;

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                // The document number is account and month, e.g. "4400_1"; the monthly postings
                // below use the same scheme.
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion

              #region JulianVortrag/Soll
              //1. Jvkz Soll
              Saldo.JvkzSoll = Convert.ToDouble(LinesArray[4].Replace("\"", ""));

              // Column 4: the debit total becomes a positive key "4" posting against the
              // Verrechnungskonto.
              if (Saldo.JvkzSoll != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "4";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;
                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                Buchung.BETRAG = Saldo.JvkzSoll;
                // A fresh Buchung's default WjMonat is passed; Saldo_LetzterMonat_WjMonat returns
                // the fiscal month used for the total.
                Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion

              #region Julianvortrag/Haben
              //2. JvkZ Haben
              Saldo.JvkZHaben = Convert.ToDouble(LinesArray[3].Replace("\"", ""));

              // Column 3: the credit total becomes a negative posting, e.g. opening -1500, debit
              // 300 and credit 200 give postings of -1500, +300 and -200.
              if (Saldo.JvkZHaben != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "4";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;
                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                Buchung.BETRAG = Saldo.JvkZHaben * -1;
                Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion
            }
          }
        }
        catch (Exception ex)
        {
          // "OK" skips the row; any other answer ends the loop.
          if (Buchung.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            break;
          }
        }
      }
    }

    //Buchung_SaldenlistePersonen
    private void Buchungen_SaldenlistePersonen(List<string> listeOriginalSaldenlistePersonenkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // Same three-posting build as the general-account version, but for the person-account list,
      // with its own columns and mapping. The balance lists are filled by SaldenlistePersonen.
      for (int i = 0; i < listeOriginalSaldenlistePersonenkonten.Count - 1; i++)
      {
        var Saldo = new Saldo();
        var Buchung = new Buchung();
        var Unterkonto = new Unterkonto();

        int BuKr = 0;

        string bkKonto = string.Empty;
        string bkDestKonto = string.Empty;
        string ukontonummer = string.Empty;

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalSaldenlistePersonenkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalSaldenlistePersonenkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          var MandantenNummer = Convert.ToInt64(LinesArray[0].Replace("\"", ""));

          var WirtschaftsJahr = DateTime.Parse(LinesArray[1].Replace("\"", "")).Year.ToString();

          if (Convert.ToInt64(MandantenNummer) == faktoren.Mandant_Nummer_Neu)
          {
            if (WirtschaftsJahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
            {
              //AltKonto der Saldenliste
              Buchung.AltKonto = LinesArray[2].Replace("\"", string.Empty);

              double out_altkonto;
              if (double.TryParse(Buchung.AltKonto, out out_altkonto))
              {
                Buchung.AltKonto = out_altkonto.ToString();
              }

              #region Konten aus skipKonto_Check 
              bool übergeben = false;
              double out_stellenZahl;
              if (double.TryParse(Buchung.AltKonto, out out_stellenZahl))
              {
                übergeben = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
              }
              else
              {
                übergeben = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
              }

              if (übergeben)
              {
                continue;
              }
              #endregion

              //Konto der Buchung
              Buchung.KONTO = Buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, Unterkonto).ToString();

              #region Fehlerbehandlung und abbruch bei Buchung abgelehnt
              // Rejected person accounts are listed and skipped before any posting is built.
              if (Buchung.Abgelehnt)
              {
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                continue;
              }
              #endregion

              bkKonto = Buchung.AltKonto;
              bkDestKonto = Buchung.KONTO;
              ukontonummer = Buchung.UKONTO_KONTO;

              // Person accounts that map onto a Neu_Skr_Sv_* account are skipped.
              if ((Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()) ||
                (Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()) ||
                (Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()))
              {
                continue;
              }
              #region EB-Buchung           U20150416

              //EbSaldo = Eb-Betrag
              Saldo.EbSaldo = Convert.ToDouble(LinesArray[7].Replace("\"", ""));

              // Column 7 holds the opening balance here, not column 5 as in the general-account
              // list.
              if (Saldo.EbSaldo != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "7";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;

                // The contra account is chosen by range exactly as in the general-account version.
                if ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <=
                    faktoren.Neu_Skr_Bis_Sachkonten)
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                }
                else if ((Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >=
                          faktoren.Neu_Skr_Von_Debitoren &&
                          (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <=
                          faktoren.Neu_Skr_Bis_Debitoren)
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                }
                else
                {
                  Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                }
                Buchung.BETRAG = Saldo.EbSaldo;
                Buchung.WjMonat = 1;

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion

              #region JulianVortrag/Soll
              //1. Jvkz Soll
              Saldo.JvkzSoll = Convert.ToDouble(LinesArray[5].Replace("\"", ""));

              // Column 5 is the debit total here.
              if (Saldo.JvkzSoll != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "4";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;
                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                Buchung.BETRAG = Saldo.JvkzSoll;
                Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion

              #region Julianvortrag/Haben
              //2. JvkZ Haben
              Saldo.JvkZHaben = Convert.ToDouble(LinesArray[6].Replace("\"", ""));

              // Column 6 is the credit total here, stored negative.
              if (Saldo.JvkZHaben != 0)
              {
                Buchung = new Buchung();
                Unterkonto = new Unterkonto();

                Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                Buchung.BUCHUNGSKREIS = BuKr;
                Buchung.BUCHUNGSSL = "4";
                Buchung.AltKonto = bkKonto;
                Buchung.KONTO = bkDestKonto;
                Buchung.UKONTO_KONTO = ukontonummer;
                Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                Buchung.BETRAG = Saldo.JvkZHaben * -1;
                Buchung.WjMonat = Saldo.Saldo_LetzterMonat_WjMonat(Buchung.WjMonat, faktoren);

                Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                Buchung.KaldenderJahrMonat = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month).ToString();
                Buchung.KaldenderJahrJahr = (DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year).ToString();
                Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
                Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat;
                Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
              }
              #endregion
            }
          }
        }
        catch (Exception ex)
        {
          if (Buchung.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            break;
          }
        }
      }
    }
    #endregion

    #region Saldenlisten
    /// <summary>
    /// Turns each general-account balance row of the target client and fiscal year into a Saldo of
    /// type "S" dated at the fiscal year's end, with opening balance split into debit or credit
    /// side, the year's movement and the closing balance, then sorts the list by account.
    /// </summary>
    private void SaldenlisteSachkonten(List<String> listeOriginalSaldenlisteSachkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      for (int i = 0; i < listeOriginalSaldenlisteSachkonten.Count - 1; i++)
      {
        var Saldo = new Saldo();

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalSaldenlisteSachkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          // Date, client and type are set before the filter, but only rows that pass it are added.
          Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
          Saldo.TypKonto = "S";

          // Column 0 must equal the new client number and column 1's year the year of Wj_Beginn;
          // other rows are passed over without a message.
          var MandantenNummer = Convert.ToInt64(LinesArray[0].Replace("\"", ""));

          var WirtschaftsJahr = DateTime.Parse(LinesArray[1].Replace("\"", "")).Year.ToString();

          if (Convert.ToInt64(MandantenNummer) == faktoren.Mandant_Nummer_Neu)
          {
            if (WirtschaftsJahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
            {
              Saldo.AltKonto = LinesArray[2].Replace("\"", "");

              // The raw account text is mapped without the leading-zero step the posting methods
              // use.
              Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Saldo.AltKonto, faktoren.KrWechselAktiv);

              // A dotted result keeps only the main account, e.g. "4400.01" becomes "4400", so
              // several sub-account rows can give balances on the same account.
              var strings = Saldo.KONTO.Split('.');
              if (strings.Length > 1)
              {
                Saldo.KONTO = strings[0];
              }

              // The Int64 conversion throws for a non-numeric mapped number and sends the row to
              // the catch.
              Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);

              //EbSaldo
              Saldo.EbSaldo = Convert.ToDouble(LinesArray[5].Replace("\"", ""));

              //JvkzSoll
              Saldo.JvkzSoll = Convert.ToDouble(LinesArray[4].Replace("\"", ""));

              //JvkZHaben
              Saldo.JvkZHaben = Convert.ToDouble(LinesArray[3].Replace("\"", ""));

              // A negative opening balance goes to the credit side as a positive value, e.g. -800
              // gives EbHaben 800; zero or positive goes to EbSoll.
              if (Saldo.EbSaldo < 0)
              {
                Saldo.EbHaben = Saldo.EbSaldo * -1;
              }
              else
              {
                Saldo.EbSoll = Saldo.EbSaldo;
              }

              // Receives the debit and the credit total in that order, the same values as JvkzSoll
              // and JvkZHaben.
              Saldo.SaldoLetzterMonat(Convert.ToDouble(LinesArray[4].Replace("\"", "")), Convert.ToDouble(LinesArray[3].Replace("\"", "")), faktoren);

              // Movement is debit minus credit and the closing balance adds the opening balance,
              // both rounded to cents, e.g. 1000 + (250.50 - 100.25) = 1150.25.
              Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2);
              Saldo.EndSaldo = Math.Round(Saldo.EbSaldo + Saldo.JahrBewegung, 2);

              thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldo);
            }

          }
        }
        catch (Exception ex)
        {
          // "OK" skips the row; any other answer leaves the method without the sort below.
          if (Saldo.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }
      // Every KONTO in the list must parse as Int64 here or the sort throws.
      thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

    /// <summary>
    /// Turns each person-account balance row of the target client and fiscal year into a Saldo,
    /// filled like the general-account version plus type and company code, and adds it to the
    /// customer list for type "D" or the supplier list otherwise; both lists are sorted at the end.
    /// </summary>
    private void SaldenlistePersonen(List<string> listeOriginalSaldenlistePersonenkonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      for (int i = 0; i < listeOriginalSaldenlistePersonenkonten.Count - 1; i++)
      {
        var Saldo = new Saldo();

        //0.BWSHINWEISES
        //1.Wj_Beginn
        //2.KontenNummer_Rohmaterial
        //3.BukrNr
        //4.TypKonto
        //5.JvkzSoll
        //6.JvkzHaben
        //7.EbBetrag

        string[] LinesArray;

        #region Trennzeichenzerlegung
        StringReader inParameter;
        try
        {
          inParameter = new StringReader(listeOriginalSaldenlistePersonenkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = true;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
        }
        catch (Exception)
        {
          #region Trennzeichenzerlegung
          inParameter = new StringReader(listeOriginalSaldenlistePersonenkonten[i]);

          var oColumn = new Microsoft.VisualBasic.FileIO.TextFieldParser(inParameter);
          oColumn.Delimiters = new string[] { ";" };
          oColumn.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
          oColumn.HasFieldsEnclosedInQuotes = false;

          LinesArray = oColumn.ReadFields();

          oColumn.Dispose();
          inParameter.Dispose();
          inParameter = null;
          #endregion
        }
        #endregion

        try
        {
          // The filter on client number and year works as in SaldenlisteSachkonten.
          Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
          Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

          var MandantenNummer = Convert.ToInt64(LinesArray[0].Replace("\"", ""));

          var WirtschaftsJahr = DateTime.Parse(LinesArray[1].Replace("\"", "")).Year.ToString();

          if (Convert.ToInt64(MandantenNummer) == faktoren.Mandant_Nummer_Neu)
          {
            if (WirtschaftsJahr == DateTime.Parse(faktoren.Wj_Beginn).Year.ToString())
            {
              Saldo.AltKonto = LinesArray[2].Replace("\"", "");

              // Person accounts map through the person-account conversion; a dotted result keeps
              // only the part before the dot.
              Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Saldo.AltKonto, faktoren.KrWechselAktiv);

              var strings = Saldo.KONTO.Split('.');
              if (strings.Length > 1)
              {
                Saldo.KONTO = strings[0];
              }

              Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);

              //EbSaldo
              Saldo.EbSaldo = Convert.ToDouble(LinesArray[7].Replace("\"", ""));

              //JvkzSoll
              Saldo.JvkzSoll = Convert.ToDouble(LinesArray[5].Replace("\"", ""));

              //JvkZHaben
              Saldo.JvkZHaben = Convert.ToDouble(LinesArray[6].Replace("\"", ""));

              //TypKonto
              Saldo.TypKonto = LinesArray[4].Replace("\"", "");

              #region Bukr

              // An empty company code leaves BuKr unset; a non-numeric one throws and the row goes
              // to the catch.
              if (!string.IsNullOrEmpty(LinesArray[3].Replace("\"", "")))
              {
                Saldo.BuKr = Convert.ToInt32(LinesArray[3].Replace("\"", ""));
              }
              #endregion
              // Same rounding as for general accounts, e.g. opening -500 with debit 200 and credit
              // 50 gives movement 150 and closing -350.
              Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2);
              Saldo.EndSaldo = Math.Round(Saldo.EbSaldo + Saldo.JahrBewegung, 2);

              // The opening balance is split by sign: -500 gives EbHaben 500, a positive or zero
              // value goes to EbSoll.
              if (Saldo.EbSaldo < 0)
              {
                Saldo.EbHaben = Saldo.EbSaldo * -1;
              }
              else
              {
                Saldo.EbSoll = Saldo.EbSaldo;
              }

              Saldo.SaldoLetzterMonat(Convert.ToDouble(LinesArray[5].Replace("\"", "")), Convert.ToDouble(LinesArray[6].Replace("\"", "")), faktoren);

              // Anything but "D" in column 4, an empty value included, is filed as supplier.
              if (Saldo.TypKonto == "D")
              {
                thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldo);
              }
              else
              {
                thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldo);
              }
            }
          }
        }
        catch (Exception ex)
        {
          if (Saldo.ErrorResult(ex, i).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }
      // Both lists are sorted by numeric KONTO, including entries added earlier in the run.
      thirdPartyProvidersImport.ListeSaldenDebitoren =
        thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      thirdPartyProvidersImport.ListeSaldenKreditoren =
        thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }
    #endregion
  }
}
