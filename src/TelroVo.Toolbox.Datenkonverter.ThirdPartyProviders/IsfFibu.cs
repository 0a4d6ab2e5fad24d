/*
 * Recognises an export by its file names, reads the client name, location and fiscal-year bounds
 * from the index XML, and then converts the semicolon-separated posting file. DatenEinlesen first
 * runs DatenfelderErmitteln, which maps the column names of the mdr table in the index XML to
 * positions in Dict_Buchungen. Konten and Verrechnungskonto_Buchungen then look up every field by
 * name through that map, so they must run after it. Both passes read the same parsed rows through
 * GetBuchungen, which caches them in listeBuchungen. Results collect in the lists of the passed
 * ThirdPartyProvidersImport, and rejected entries go to its static hint lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;
using System.Globalization;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
  /// <summary>
  /// The property block fixes which import options the form offers for this source. Only general
  /// ledger accounts, debtors, creditors and bookings are both enabled and checked. The client
  /// option is checked but cannot be changed.
  /// </summary>
  class IsfFibu : IThirdPartyProvider
  {
    /// <summary>
    /// Reports the preparation mode. Verrechnungskonto_Buchungen posts every ordinary line against
    /// the clearing account, which matches this mode.
    /// </summary>
    public string Aufbereitungsart
    {
      get
      {
        return "Verrechnungskonto";
      }
    }

    public bool Automatically { get; set; }
    public bool cbx_Aufbereitung_Enabled { get; set; }
    public bool Buchungskreisverwaltung { get; set; }
    public bool Controlling_Verwaltung { get { return false; } }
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
    /// <summary>
    /// Windows-1252 is the default for reading the posting CSV. A caller can replace it, but only
    /// before GetBuchungen first loads the file, because the cached rows keep the decoding they
    /// were read with.
    /// </summary>
    public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

    /// <summary>
    /// The class does not override ToString, so this yields the namespace-qualified type name.
    /// Callers keep only its last dot-separated segment as the provider label.
    /// </summary>
    public string NameDerKlasse
    {
      get
      {
        return this.ToString();
      }
    }

    /// <summary>
    /// Accepts the file set only when at least one file name starts with mdr and at least one
    /// contains index, compared in lower case. For example, mdr0001.csv plus index.xml returns
    /// true, while mdr0001.csv alone returns false. The paths are only parsed into FileInfo
    /// objects; no file is opened.
    /// </summary>
    public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
    {
      string pruefeMitDatennummer = "mdr";
      string pruefeMitIndex = "index";
      bool hasMdr = false;
      bool hasIndex = false;

      foreach (string s in FremdanbieterInfos)
      {
        FileInfo file = new FileInfo(s);

        if (file.Name.ToLower().StartsWith(pruefeMitDatennummer))
        {
          hasMdr = true;
        }
        if (file.Name.ToLower().Contains(pruefeMitIndex))
        {
          hasIndex = true;
        }
      }

      return hasMdr & hasIndex;
    }

    public List<string> EmbeddedProvider()
    {
      return new List<string>() { "ISF-Finanzbuchhaltung" };
    }

    /// <summary>
    /// Returns true only when ProviderName matches an entry of EmbeddedProvider exactly, including
    /// case. No control is changed here.
    /// </summary>
    public bool SetControls(string ProviderName)
    {
      bool isAvailable = false;

      List<string> list = EmbeddedProvider();

      foreach (string s in list)
      {
        if (s == ProviderName)
        {
          isAvailable = true;
          break;
        }
      }
      return isAvailable;
    }
    /// <summary>
    /// Holds the rows of the posting file split on semicolons. Konten and
    /// Verrechnungskonto_Buchungen share this list; null means it has not been loaded yet.
    /// </summary>
    private List<string[]> listeBuchungen;

    /// <summary>
    /// Parses the file at path through Faktoren.PrepareData on the first call only. Later calls
    /// return the same list whatever path they pass, so the first path is used until the field
    /// changes.
    /// </summary>
    private List<string[]> GetBuchungen(string path)

    {

      if (listeBuchungen == null)
      {
        listeBuchungen =Faktoren.PrepareData(path, new string[] { ";" }, encoding);        
      }      
      return listeBuchungen;
    }
    /// <summary>
    /// Builds a single client record from the export folder and returns it in a list. In manual
    /// mode, Analyse.FremdanbieterCheckManuell sets the record's Result; in automatic mode,
    /// detection is taken as successful. Exactly one index*.xml must exist below PathZeitraum. With
    /// more than one, the record is returned with an empty client number and Result false. With
    /// none, the returned list is empty.
    /// </summary>
    public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
      Analyse analyse = new Analyse();
      // Hier werden die Mandantenstammdaten aufgelistet.
      List<Mandantenstamm> ls_Mandanten = new List<Mandantenstamm>();

      FileInfo fi;
      string clubName = string.Empty;

      Mandantenstamm mandantenstamm = new Mandantenstamm();
      Dictionary<string, int> numberOfSuplliersAndCustomers = new Dictionary<string, int>();

      if (ErkennungArt == "manuell")
      {
        analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
      }
      else
      {
        // Automatic detection skips the manual check and marks the record as valid straight away.
        mandantenstamm.Result = true;
      }

      // A failed manual check returns a record with an empty client number only if the error
      // dialog answers OK. Any other answer falls through to the final return, which gives an
      // empty list.
      if (mandantenstamm.Result == false)
      {
        if (analyse.ErrorResult(ProviderName).ToString() == "OK")
        {
          mandantenstamm.Mandantennummer = string.Empty;
          ls_Mandanten.Add(mandantenstamm);
          return ls_Mandanten;
        }
      }
      else
      {
        List<string> liste_Index_Xml = new List<string>();
        // Searches all subfolders, so index.xml and index1.xml in different folders both count
        // towards the limit of one.
        liste_Index_Xml = Directory.EnumerateFiles(PathZeitraum, ("index*.xml").ToLower(), SearchOption.AllDirectories).ToList();

        // Several index files mean several fiscal years in one folder. The error helper gets the
        // file count and the short provider name, and the record is returned as invalid.
        if (liste_Index_Xml.Count > 1)
        {
          mandantenstamm.Error_AnzahlJahre_Result(liste_Index_Xml.Count, NameDerKlasse.Split(new char[] { '.' }).Last()).ToString();
          liste_Index_Xml.Clear();
          mandantenstamm.Mandantennummer = string.Empty;
          mandantenstamm.Result = false;
          ls_Mandanten.Add(mandantenstamm);
          return ls_Mandanten;
        }
        else if (liste_Index_Xml.Count==1)
        {
          string index_xml = liste_Index_Xml.FirstOrDefault();

          if (File.Exists(index_xml))
          {
            fi = new FileInfo(index_xml);
            FileInfo file1 = new FileInfo(fi.FullName);
            clubName = file1.Directory.Name;

            // Datentraeger (Was wird geliefert.
            List<string> ls_dataSupplier = new List<string>();
            XmlDocument xml = new XmlDocument();
            xml.Load(file1.FullName);
            XmlNodeList list_DataSupplier = xml.DocumentElement.GetElementsByTagName("DataSupplier");

            for (int z = 0; z < list_DataSupplier.Count; z++)
            {
              // Slashes are removed from the inner XML, so closing tags such as </Name> turn into
              // <Name>. Splitting on the three tag names then separates the values. For
              // <Name>A</Name><Location>B</Location> the parts are '', 'A', '', 'B', so index 1
              // holds the name and index 3 the location. Slashes inside the values are removed as
              // well.
              ls_dataSupplier.Add(list_DataSupplier[z].InnerXml.Replace(@"/", ""));
            }

            for (int r = 0; r < ls_dataSupplier.Count; r++)
            {
              string[] stringSeparators = new string[] { "<Name>", "<Location>", "<Comment>" };
              string[] result;
              result = ls_dataSupplier[r].Split(stringSeparators, StringSplitOptions.None);

              // The raw &amp; entity in the name is replaced by 'und'. When there are several
              // DataSupplier nodes, each one overwrites the same record, so the last node wins.
              string temp_Mandantenname1 = result[1].Replace("&amp;", "und");
              string temp_Ort = result[3];

              mandantenstamm.Name1 = temp_Mandantenname1;
              mandantenstamm.Kurzbezeichnung = temp_Mandantenname1;
              mandantenstamm.Ort = temp_Ort;
              mandantenstamm.PathOriginalFibu = fi.DirectoryName;

              mandantenstamm.Provider = NameDerKlasse.Split(new char[] { '.' }).Last();
              mandantenstamm.Result = true;
            }
          }

          if (File.Exists(index_xml))
          {
            try
            {
              // Wirtschaftsjahr

              List<string> listeDateien = new List<string>();

              // Dateiverzeichnis
              fi = new FileInfo(index_xml);
              mandantenstamm.PathOriginalFibu = fi.DirectoryName;

              XmlDocument doc = new XmlDocument();

              try
              {
                doc.Load(fi.FullName);
                // Collects every URL listed in the index and sorts the list with the default
                // string ordering. The first sorted file that carries a valid range later fixes
                // the fiscal year.
                XmlNodeList list = doc.DocumentElement.GetElementsByTagName("URL");

                for (int k = 0; k < list.Count; k++)
                {
                  listeDateien.Add(list[k].InnerXml);
                }
                listeDateien = listeDateien.OrderBy(q => q).ToList();
              }
              catch(Exception) { }
              
              Zeitraum zeitram = new Zeitraum();
              List<Zeitraum> liste_Zeitraum = new List<Zeitraum>();

              XmlDocument doc2 = new XmlDocument();
              doc2.Load(fi.FullName);
              // Each Media/Table whose URL matches a listed file contributes the From/To pair of
              // the first Validity child that has both values. A child missing either value
              // throws, and the catch moves on to the next child.
              XmlNodeList nodlist_MediaTable = doc2.DocumentElement.SelectNodes("//Media//Table");
              try
              {
                for (int i = 0; i < listeDateien.Count; i++)
                {
                  foreach (XmlNode xnT in nodlist_MediaTable)
                  {
                    if ((xnT.SelectSingleNode("URL").InnerText ?? "") == (listeDateien[i] ?? ""))
                    {
                      XmlNode nod = xnT.SelectSingleNode("Validity");

                      if (nod != null)
                      {
                        try
                        {
                          foreach (XmlNode np in nod.ChildNodes)
                          {
                            zeitram = new Zeitraum();
                            zeitram.Datei = listeDateien[i];
                            try
                            {
                              zeitram.Anfang = np.SelectSingleNode("From").InnerText;
                              zeitram.Ende = np.SelectSingleNode("To").InnerText;
                            }
                            catch (Exception)
                            {
                              continue;
                            }
                            liste_Zeitraum.Add(zeitram);
                            // Keeps only the first complete range per table.
                            break;
                          }
                        }
                        catch (Exception) { }
                      }
                    }
                  }
                }
              }
              catch (Exception) { }

              // WJ-Von/Bis ermitteln
              List<string> List_WJ_Plus_3Jahre = new List<string>();
              // Only the first collected range is used, stored as a single 'from;to' string and
              // split again at the semicolon.
              if (liste_Zeitraum.Count > 0)
              {
                foreach (Zeitraum f in liste_Zeitraum)
                {
                  List_WJ_Plus_3Jahre.Add(f.Anfang + ";" + f.Ende);
                  break;
                }

                String[] words = List_WJ_Plus_3Jahre[0].Split(new char[] { ';' });

                DateTime dateValue;
                // In these formats '/' stands for the culture's date separator, so with de-DE the
                // pattern dd/MM/yyyy matches dd.MM.yyyy text.
                string[] formats = {
                        "dd/MM/yyyy", "M/d/yyyy h:mm tt",
                        "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                        "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                        "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                        "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};

                // A successful parse only chooses the branch; dateValue is not used. The parts are
                // cut from the text by position: day at 0–1, month at 3–4, year at 6–9.
                if (DateTime.TryParseExact(words[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out dateValue))
                {
                  mandantenstamm.WjBeginn = words[0];
                  mandantenstamm.WjBeginnTag = words[0].Substring(0, 2);
                  mandantenstamm.WjBeginnMonat = words[0].Substring(3, 2);
                  mandantenstamm.WjBeginnJahr = words[0].Substring(6, 4);
                  mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                  mandantenstamm.WjEnde = words[1];
                  mandantenstamm.WjEndeTag = words[1].Substring(0, 2);
                  mandantenstamm.WjEndeMonat = words[1].Substring(3, 2);
                  mandantenstamm.WjEndeJahr = words[1].Substring(6, 4);
                }
                else
                {
                  // The fallback reads compact yyyyMMdd text (year at 0–3, month at 4–5, day at
                  // 6–7) and rebuilds it as dd.MM.yyyy. Text shorter than eight characters throws
                  // here.
                  mandantenstamm.WjBeginnTag = words[0].Substring(6, 2);
                  mandantenstamm.WjBeginnMonat = words[0].Substring(4, 2);
                  mandantenstamm.WjBeginnJahr = words[0].Substring(0, 4);
                  mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                  mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                  mandantenstamm.WjEndeTag = words[1].Substring(6, 2);
                  mandantenstamm.WjEndeMonat = words[1].Substring(4, 2);
                  mandantenstamm.WjEndeJahr = words[1].Substring(0, 4);
                  mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                }
              }              
            }
            catch (Exception ex)
            {
              // Any failure in the fiscal-year block is shown only as a notice. The record is
              // still returned with whatever fields were filled before the failure.
              MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
          }

          List<String> list_Dat_Debitoren = new List<string>();
          // If dtb_mandant2.csv exists anywhere below the folder, MandantenstammGespeichert
          // receives the record together with every path found.
          list_Dat_Debitoren = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
          if (list_Dat_Debitoren.Count > 0)
          {
            mandantenstamm.MandantenstammGespeichert(mandantenstamm, list_Dat_Debitoren);
          }
          // The record is added even when no fiscal-year range was found.
          ls_Mandanten.Add(mandantenstamm);
        }
      }
      return ls_Mandanten;
    }


    /**************************************************************************************************************************************/
    // Importmethoden

    public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
      // Conversion entry point. It picks the posting file, maps its columns, then builds the
      // master accounts before the bookings.
      string errorDetails = string.Empty;

      /********************************************************************************/
      // Auflistung - Dateinamen 
      FileInfo fi;

      string csv_Buchungen = string.Empty;

      // Among all CSV files below Path_Import, the last one whose name contains mdr is taken, and
      // only when bookings are selected. Otherwise csv_Buchungen stays empty and no accounts or
      // bookings are built, although the column map is still rebuilt.
      foreach (string s in Directory.EnumerateFiles(faktoren.Path_Import, ("*.csv").ToLower(), SearchOption.AllDirectories))
      {
        fi = new FileInfo(s);
        if (fi.Name.ToLower().Contains("mdr") && (faktoren.Chk_Buchungen == true))
        {
          csv_Buchungen = fi.FullName;
        }
      }

      // Must run before both passes, because they find every column only through Dict_Buchungen.
      DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

      if (!string.IsNullOrEmpty(csv_Buchungen))
      {
        // Konten runs first and loads the row cache that the booking pass then reuses.
        Konten(csv_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        Verrechnungskonto_Buchungen(csv_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
      }
    }

    /// <summary>
    /// Rebuilds Dict_Buchungen from scratch, mapping each field Name in the mdr table's
    /// VariableLength block to a zero-based column position. When index.xml is missing or cannot be
    /// read, the map stays empty or partial, and the later passes skip every row whose R100KTO
    /// position is unknown.
    /// </summary>
    private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
    {
      thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

      string index_Xml_Datei = "index.xml";

      List<string> liste_Datei = new List<string>();

      liste_Datei = Directory.EnumerateFiles(faktoren.Path_Import, ("mdr*.csv").ToLower(), SearchOption.AllDirectories).ToList();

      if (liste_Datei.Count > 0)
      {
        List<string> liste_Index_Xml = new List<string>();
        liste_Index_Xml = Directory.EnumerateFiles(faktoren.Path_Import, ("index*.xml").ToLower(), SearchOption.AllDirectories).ToList();

        if (liste_Index_Xml.Count > 0)
        {
          // Pfad zum Index XML
          index_Xml_Datei = new FileInfo(liste_Index_Xml.FirstOrDefault()).Name;
          // Only the name of the first index file is kept. It is looked up in the folder of the
          // first mdr file: that file path is wrapped in a DirectoryInfo so that Parent gives its
          // folder.
          DirectoryInfo io = new DirectoryInfo(liste_Datei.First());
          io = io.Parent;

          if (File.Exists(Path.Combine(io.FullName, index_Xml_Datei)))
          {
            XmlDocument doc = new XmlDocument();
            try
            {
              doc.Load(Path.Combine(io.FullName, index_Xml_Datei));
              XmlNodeList nodlist_MediaTable = doc.DocumentElement.SelectNodes("//Media//Table");

              foreach (XmlNode xn in nodlist_MediaTable)
              {
                // Every table whose URL contains mdr adds columns. If several tables match, the
                // later ones add only names not yet seen, with positions counted from zero again.
                if ((xn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("mdr"))
                {
                  XmlNode nodVariableLength = xn.SelectSingleNode("VariableLength");

                  try
                  {
                    // Children without a Name throw and continue before the increment, so they
                    // take no position. A duplicate name keeps its first position but still uses
                    // up one. For example, A, (no Name), B, A gives A→0 and B→1, and the second A
                    // uses up position 2.
                    int spalte = 0;

                    foreach (XmlNode nodelist_VariableLength in nodVariableLength.ChildNodes)
                    {
                      Datenfeld datenfeld = new Datenfeld();
                      try
                      {
                        datenfeld.Feld = nodelist_VariableLength.SelectSingleNode("Name").InnerText;
                      }
                      catch (Exception)
                      {
                        continue;
                      }
                      if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                      {
                        thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, spalte);
                      }
                      spalte += 1;
                    }
                  }
                  catch (Exception) { }
                }
              }
            }
            catch (Exception ex)
            {
              MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                    "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
          else
          {
            MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
          liste_Index_Xml.Clear();
        }
        else
        {
          MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        liste_Datei.Clear();
      }
    }
    /**************************************************************************************************************************************/

    private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // Creates master records from the account column of every posting row. A converted account
      // whose number is no longer than Neu_Skr_Laenge_Sachkonten becomes a general ledger account.
      // A longer one becomes a personal account, filed as a debtor or creditor.
      // DebiKreditSachKonten records the account numbers already stored, so each one is kept only
      // once.
      List<string[]> list_Buchungen = GetBuchungen(path);

      Dictionary<string, int> DebiKreditSachKonten = new Dictionary<string, int>();

      long line = 0;
      foreach (var actualLine in list_Buchungen)
      {
        Sachkonto mo_Konto = new Sachkonto();
        Unterkonto mo_Unterkonto = new Unterkonto();
        Personenkonto mo_Personenkonto = new Personenkonto();
        line++;

        try
        {
          // Every master account is dated at the fiscal-year start of the target client.
          mo_Konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
          mo_Konto.MANDANT = faktoren.Mandant_Nummer_Neu;

          int index;          
          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100KTO", out index))
          {
            mo_Konto.AltKonto = actualLine[index].Replace("\"", "");
            double dResult;
            // Numeric text is normalised through double, so '0001200' becomes '1200'. Non-numeric
            // values stay as they were read.
            if (double.TryParse(mo_Konto.AltKonto, out dResult))
            {
              mo_Konto.AltKonto = dResult.ToString();
            }
            mo_Konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(mo_Konto.AltKonto, faktoren.KrWechselAktiv);

            double result2;
            // A non-numeric result means the chart conversion found no valid number. Without an
            // active chart change, the account is flagged as rejected in the static hint list.
            // With an active change, the row is dropped without a hint.
            if (!double.TryParse(mo_Konto.KONTO, out result2))
            {
              if (faktoren.KrWechselAktiv == false)
              {
                mo_Konto.Abgelehnt = true;
                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(mo_Konto);
                continue;
              }

              if (faktoren.KrWechselAktiv == true)
              {
                continue;
              }
            }

          }
          else
          {
            // Rows are skipped when the map has no R100KTO position, so without that column no
            // accounts are built at all.
            continue;
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R030NAME", out index))
          {
            mo_Konto.KURZBEZ = actualLine[index].Replace("\"", "");
            mo_Konto.BEZEICHNUNG = actualLine[index].Replace("\"", "");
          }

          // A converted number such as '1200.5' is split: 1200 stays the main account and 5
          // becomes the sub-account. The sub-account is created with the main account's text, and
          // the main account's texts are then blanked.
          string[] arrayKontonummer = mo_Konto.KONTO.Split(new char[] { '.' });
          if (arrayKontonummer.Length > 1)
          {
            mo_Konto.KONTO = arrayKontonummer[0];
            mo_Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, arrayKontonummer[1], mo_Konto.BEZEICHNUNG, arrayKontonummer[0]);
            mo_Konto.KURZBEZ = "";
            mo_Konto.BEZEICHNUNG = "";
          }

          // The first row for an account decides its record; later rows with the same number add
          // only a general ledger sub-account not seen before.
          if (DebiKreditSachKonten.ContainsKey(mo_Konto.KONTO) == false)
          {
            // This compares string lengths. With a length of 4, '1200' becomes a general ledger
            // account and '10000' a personal account.
            if (mo_Konto.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten)
            {
              double dValue;
              if (double.TryParse(mo_Konto.KONTO, out dValue))
              {
                mo_Konto.Sachkonto_Nummern_Erweitern(mo_Konto, faktoren);
              }

              thirdPartyProvidersImport.ListeStammSachkonten.Add(mo_Konto);
              // The sub-account is stored only when its record type reads UK.
              if (mo_Unterkonto.SATZARTUKTO == "UK")
              {
                thirdPartyProvidersImport.ListeStammUnterkonten.Add(mo_Unterkonto);
                DebiKreditSachKonten[arrayKontonummer[0] + "." + arrayKontonummer[1]] = 0;
              }
            }
            else
            {
              mo_Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
              mo_Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
              mo_Personenkonto.AltKonto = mo_Konto.AltKonto;
              mo_Personenkonto.KONTO = mo_Konto.KONTO;
              mo_Personenkonto.KURZBEZ = mo_Konto.KURZBEZ;
              mo_Personenkonto.BEZEICHNUNG = mo_Konto.BEZEICHNUNG;

              double result;
              if (double.TryParse(mo_Personenkonto.KONTO, out result))
              {
                // For example, account 10001 with a multiplier of 10 becomes 100010 before the
                // range check.
                if (faktoren.Multiplikator_Personenkonten > 1)
                {
                  mo_Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(mo_Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                }
                // Numbers outside the range from Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Kreditoren
                // show a dialog. OK records the account as a hint and moves on. Any other answer
                // leaves the whole pass, and the sorting at the end is skipped.
                if (Convert.ToInt64(mo_Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(mo_Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                {
                  if (mo_Personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == System.Windows.Forms.DialogResult.OK)
                  {
                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(mo_Personenkonto);
                    continue;
                  }
                  else
                  {
                    return;
                  }
                }
              }

              // Numbers up to Neu_Skr_Bis_Debitoren are debtors and all higher ones are creditors.
              // A non-numeric number throws here and goes to the error handler.
              if (Convert.ToInt64(mo_Personenkonto.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
              {
                thirdPartyProvidersImport.ListeStammDebitoren.Add(mo_Personenkonto);
              }
              else
              {
                thirdPartyProvidersImport.ListeStammKreditoren.Add(mo_Personenkonto);
              }
            }
            // An account is marked as handled only after it has been stored. Rows skipped or
            // rejected above never reach this point, so a later row with the same account is
            // examined again.
            if (DebiKreditSachKonten.ContainsKey(mo_Konto.KONTO) == false)
            {
              DebiKreditSachKonten.Add(mo_Konto.KONTO, 0);
            }
          }
          else if (mo_Unterkonto.SATZARTUKTO == "UK" && mo_Konto.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten && !DebiKreditSachKonten.ContainsKey(arrayKontonummer[0] + "." + arrayKontonummer[1]))
          {
            thirdPartyProvidersImport.ListeStammUnterkonten.Add(mo_Unterkonto);
            DebiKreditSachKonten.Add(arrayKontonummer[0] + "." + arrayKontonummer[1], 0);
          }
        }
        catch (Exception ex)
        {

          // If the error dialog answers OK, the next row is processed; any other answer ends the
          // pass without sorting.
          if (mo_Konto.ErrorResult(ex, line).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }

      // Neu Sortieren
      thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      // The lists are sorted numerically through Convert.ToInt64, so a non-numeric KONTO in any of
      // them throws here.
      thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
      thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

    /*************************************************************************/

    private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
      // Builds one booking per posting row. Ordinary rows post against the clearing account;
      // carry-forward rows post against an opening-balance account. Amounts are parsed with German
      // number rules.
      CultureInfo german = CultureInfo.CreateSpecificCulture("de-DE");

      List<string[]> list_Buchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);      
      long line = 0;
      // Iterates the rows cached by GetBuchungen, which Konten has already loaded for the same
      // path.
      foreach (var actualLine in GetBuchungen(path))
      {
        Buchung mo_Buchung = new Buchung();
        Unterkonto mo_Unterkonto = new Unterkonto();
        string ze_Sachkonto_Steuerschl = string.Empty;
        line++;

        try
        {

          mo_Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

          int index;          
          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100KTO", out index))
          {
            mo_Buchung.AltKonto = actualLine[index].Replace("\"", "");
            double dResult;
            if (double.TryParse(mo_Buchung.AltKonto, out dResult))
            {
              mo_Buchung.AltKonto = dResult.ToString();
            }

            // Rows whose normalised account text equals the target chart's opening-balance general
            // ledger account are skipped.
            if (mo_Buchung.AltKonto.Equals(faktoren.Neu_Skr_Sv_Sach.ToString()))
            {
              continue;
            }

            // Rows for account 90010 are always dropped.
            if (mo_Buchung.AltKonto.Equals("90010"))
            {
              continue;
            }

            bool result;
            // Numeric accounts are checked in their Int64 text form; all others are checked as
            // read.
            if (double.TryParse(mo_Buchung.AltKonto, out dResult))
            {
              result = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(mo_Buchung.AltKonto).ToString());
            }
            else
            {
              result = kontenrahmen_Alt.SkipKonto_Check(mo_Buchung.AltKonto);
            }

            if (result == true)
            {
              continue;
            }

            // If Ermitteln_Konto marks the booking as rejected, the booking goes to the static
            // hint list instead of the result.
            mo_Buchung.KONTO = mo_Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, mo_Unterkonto).ToString();

            if (mo_Buchung.Abgelehnt == true)
            {
              ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(mo_Buchung);
              continue;
            }
          }
          else
          {
            continue;
          }
          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100GGKTO", out index))
          {
            // The original counter account is kept only in the free fields: raw in field 1,
            // converted in field 2. GEGENKONTO is set further below from the clearing or
            // opening-balance accounts.
            mo_Buchung.AltGegenkonto = actualLine[index].Replace("\"", "");
            mo_Buchung.BU_FREIESFELD1 = mo_Buchung.AltGegenkonto;
            mo_Buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(mo_Buchung.AltGegenkonto, faktoren.KrWechselAktiv);
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100WIMO", out index))
          {
            // The fiscal-year month is turned into a booking date by faktoren.BuchungsMonat. The
            // calendar month and year are then parsed back from that date text.
            mo_Buchung.WjMonat = Convert.ToInt32(actualLine[index].Replace("\"", string.Empty));
            mo_Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(mo_Buchung.WjMonat)).ToShortDateString();

            mo_Buchung.KaldenderJahrMonat = DateTime.Parse(mo_Buchung.BUCHUNGSDATUMTAG).Month.ToString();
            mo_Buchung.KaldenderJahrJahr = DateTime.Parse(mo_Buchung.BUCHUNGSDATUMTAG).Year.ToString();
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BELD", out index))
          {
            string zeBELEGDATUM_TAG = string.Empty;
            string zeBELEGDATUM_MONAT = string.Empty;
            string zeBELEGDATUM_JAHR = string.Empty;

            String strTempInput2 = actualLine[index].Replace("\"", "");
            // Eight characters are read as yyyyMMdd, and seven as yyyyMdd with a one-digit month.
            // Any other length shows a message and leaves the parts empty. The resulting date '..'
            // then fails Convert.ToDateTime, and the row goes to the error handler.
            if (strTempInput2.Count() == 8)
            {
              zeBELEGDATUM_JAHR = strTempInput2.Substring(0, 4);
              zeBELEGDATUM_MONAT = strTempInput2.Substring(4, 2);
              zeBELEGDATUM_TAG = strTempInput2.Substring(6, 2);
            }
            else if (strTempInput2.Count() == 7)
            {
              zeBELEGDATUM_JAHR = strTempInput2.Substring(0, 4);
              zeBELEGDATUM_MONAT = strTempInput2.Substring(4, 1);
              zeBELEGDATUM_TAG = strTempInput2.Substring(5, 2);
            }
            else
            {
              MessageBox.Show("ungültiges Belegdatum in Zeile " + line.ToString(), "Buchungsaetze_GDPdU.csv");
            }

            mo_Buchung.BELEGDATUM = zeBELEGDATUM_TAG + "." + zeBELEGDATUM_MONAT + "." + zeBELEGDATUM_JAHR;
            mo_Buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(mo_Buchung.BELEGDATUM), faktoren);
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BELNR", out index))
          {
            mo_Buchung.BELEGNR = actualLine[index].Replace("\"", "");
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUTX", out index))
          {
            // Semicolons are removed from the booking text.
            mo_Buchung.BUCHUNGSTEXT = actualLine[index].Replace("\"", "").Replace(";", "");
          }

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUBET", out index))
          {
            bool monkey = false;

            string testo = actualLine[index].Replace("\"", "");

            // Minus signs are removed, the value is parsed with de-DE and divided by 100, and then
            // the sign is restored. For example, '-12345' becomes 123.45 and then -123.45.
            if (testo.StartsWith("-"))
            {
              testo = testo.Replace("-", string.Empty);
              monkey = true;
            }
            mo_Buchung.BETRAG = (Convert.ToDouble(testo, german) / 100);

            if (monkey)
              mo_Buchung.BETRAG = mo_Buchung.BETRAG * -1;

          }
           

          // A zero amount produces no booking.
          if (mo_Buchung.BETRAG == 0)
            continue;

          if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUTXS", out index))
          {
            ze_Sachkonto_Steuerschl = actualLine[index].Replace("\"", "").Replace(";","");
          }

          // Rows with tax key 99 whose text is exactly 'sammelbuchung', in any case, are skipped.
          if (ze_Sachkonto_Steuerschl.Equals("99") & mo_Buchung.BUCHUNGSTEXT.ToLower().Equals("sammelbuchung"))
          {
            continue;
          }
          else
          {

            // For tax key 99 carry-forward rows, the counter account depends on the account: a
            // general ledger length gives Neu_Skr_Sv_Sach, the debtor range gives Neu_Skr_Sv_Deb,
            // and anything higher gives Neu_Skr_Sv_Kred. The booking gets key 7 and also keeps the
            // amount in BetragSaldovortrag.
            if (ze_Sachkonto_Steuerschl.Equals("99") & mo_Buchung.BUCHUNGSTEXT.ToLower().Contains("saldovortrag"))
            {
              if (mo_Buchung.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten)
              {
                mo_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
              }
              else
              {
                if (Convert.ToInt64(mo_Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                {
                  mo_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                }
                else
                {
                  mo_Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                }
              }
              mo_Buchung.BUCHUNGSSL = "7";
              mo_Buchung.BetragSaldovortrag = mo_Buchung.BETRAG;
            }
            else
            {
              // Every other row is posted against the clearing account with key 4.
              mo_Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
              mo_Buchung.BUCHUNGSSL = "4";
            }
          }

          thirdPartyProvidersImport.ListeBuchung.Add(mo_Buchung);
        }
        catch (Exception ex)
        {
          // If the error dialog answers OK, the next row is processed; any other answer ends the
          // pass before the cache is emptied.
          if (mo_Buchung.ErrorResult(ex, line).ToString() == "OK")
          {
            continue;
          }
          else
          {
            return;
          }
        }
      }

      // Empties the rows shared with Konten once both passes have finished with them.
      listeBuchungen.Clear();
    }


  }
}
