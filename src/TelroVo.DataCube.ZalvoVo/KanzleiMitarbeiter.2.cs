/*
 * Gathers employee records of each office from every datatablemitarbeiter.csv below the configured
 * data folder and bulk-inserts them into the KanzMitarbeiter table. For each file,
 * Get_Kanzlei_Mitarbeiter maps the first row's column names to indexes in DictKanzMitarbeiter. It
 * then builds one KanzleiMitarbeiter per data row, taking the office number from the file's parent
 * folder, and gathers the rows of all files in one list. After a single insert it deletes the
 * files that were read and their "-konvertiert" companions. Connection values, OrgId and OrgIdName
 * come from the Faktoren argument.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
  /// <summary>
  /// One row of KanzMitarbeiter. The instance that runs Get_Kanzlei_Mitarbeiter also acts as the
  /// parser and holds the column map, while each parsed row is a separate new instance.
  /// </summary>
  public class KanzleiMitarbeiter : IDataItem
  {
    #region Constructors

    public KanzleiMitarbeiter()
      : base()
    {
      ;
    }

    #endregion
    #region Properties
    public long Kanzlei
    {
      get;
      set;
    }
    public long MitarbeiterNr
    {
      get;
      set;
    }
    public string BBSUser
    {
      get;
      set;
    }
    public string Nachname
    {
      get;
      set;
    }
    public string Vorname
    {
      get;
      set;
    }

    /// <summary>
    /// Initiales Eintrittsdatum.
    /// </summary>
    public DateTime Eintritt
    {
      // Both this and Austritt start at DateTime.FromOADate(0), the OLE Automation base date. They
      // keep it when the CSV has no such column or its value does not parse as a date.
      get;
      set;
    } = DateTime.FromOADate(0);
    /// <summary>
    /// Initiales Austrittsdatum.
    /// </summary>
    public DateTime Austritt
    {
      get;
      set;
    } = DateTime.FromOADate(0);
    public string KurzBezeichnung
    {
      get;
      set;
    }
    public string Standort
    {
      get;
      set;
    }
    public string Team
    {
      get;
      set;
    }
    public string Kostenstelle
    {
      get;
      set;
    }
    /// <summary>
    /// Both hourly rates are stored rounded to two places, so 85.456 becomes 85.46. A missing
    /// column or an unparsable value leaves 0.
    /// </summary>
    public double StundensatzExtern
    {
      get;
      set;
    }
    public double StundensatzIntern
    {
      get;
      set;
    }
    /// <summary>
    /// Exportdatum der Excel-Export-Datei.
    /// </summary>
    public DateTime Exportdatum
    {
      // Set to DateTime.Now when an instance is built, so each row carries the moment it was
      // parsed rather than one shared run time.
      get;
      private set;
    } = DateTime.Now;
    /// <summary>
    /// These ids have private setters and are filled only by Get_Kanzlei_Mitarbeiter, from the
    /// Faktoren values and the parsed numbers.
    /// </summary>
    public string OrgId
    {
      get;
      private set;
    }
    public string OrgIdName
    {
      get;
      private set;
    }
    public string KanzleiId
    {
      get;
      private set;
    }
    public string MitarbeiterId
    {
      get;
      private set;
    }
    /// <summary>
    /// Maps each header name of the file being read to its column index. When a name repeats, the
    /// first position wins. Lookups are case-sensitive, so a header spelled mitarbeiternr would not
    /// match MitarbeiterNr.
    /// </summary>
    private Dictionary<string, int> DictKanzMitarbeiter
    {
      get;
      set;
    }

    #endregion
    #region Methods

    /// <summary>
    /// Finds every datatablemitarbeiter.csv below Path_AddisonData and reads them as
    /// semicolon-separated text in code page 1252. It bulk-inserts the records into KanzMitarbeiter
    /// and deletes each source file once stored, and its "-konvertiert" companion. It returns an
    /// empty list after a successful insert. If nothing was read, it returns the unsent records.
    /// </summary>
    public List<IDataItem> Get_Kanzlei_Mitarbeiter(
      GallaNex gallaNex,
      Faktoren faktoren)
    {
      // Counts header rows. It and the column map are set back for each file, so the first row of
      // every file is read as that file's header.
      int i = 0;
      this.DictKanzMitarbeiter = new Dictionary<string, int>();
      // Accumulates the rows of every file. The duplicate check and the single insert below both
      // work on this whole list.
      List<IDataItem> lstKanzMa = new List<IDataItem>();
      // Only files read to the end without an exception are listed here, and only these are
      // deleted later.
      List<string> lstGeleseneDateien = new List<string>();
      {
        string strSqlServer = faktoren.SqlServer;
        string strSqlDbo = faktoren.SqlDbo;
        string strSqlUser = faktoren.SqlUser;
        string strSqlPassword = faktoren.SqlPassword;

        // The four connection values are passed through Profile.Base64Decode before they reach
        // BulkInsert2.
        strSqlServer = Profile.Base64Decode(strSqlServer);
        strSqlDbo = Profile.Base64Decode(strSqlDbo);
        strSqlUser = Profile.Base64Decode(strSqlUser);
        strSqlPassword = Profile.Base64Decode(strSqlPassword);

        // When the folder is missing, a message box is shown regardless of
        // Statics.ApplicationRunOnpremise, and the empty list is returned.
        if (Directory.Exists(faktoren.Path_AddisonData))
        {
          #region Prepare data

          // Searches all subfolders. The name of each match's parent folder becomes the office
          // number, so a file in a folder named 1001 gives Kanzlei 1001.
          List<string> lst_directoryFiles = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablemitarbeiter.csv".ToLower(), SearchOption.AllDirectories).ToList<string>();

          foreach (string text_File in lst_directoryFiles)
          {
            try
            {
              string str = text_File;
              i = 0;
              this.DictKanzMitarbeiter = new Dictionary<string, int>();
              // Splits each line at ';' using code page 1252. Each string[] is one row, and the
              // first is the header.
              List<string[]> lst_KurzBezeichnung = Faktoren.PrepareData(str, new string[] { ";" }, Encoding.GetEncoding(1252));

              DirectoryInfo dirInfo = new DirectoryInfo(text_File);
              dirInfo = dirInfo.Parent;
              string ordnerName = dirInfo.Name;

              foreach (string[] zeile in lst_KurzBezeichnung)
              {
                KanzleiMitarbeiter konkreterMitarbeiter = new KanzleiMitarbeiter();

                // Header row: each column name is mapped to its position, and the row itself
                // produces no record.
                if (i == 0)
                {
                  int j = 0;
                  foreach (string spalte in zeile)
                  {
                    if (!this.DictKanzMitarbeiter.ContainsKey(spalte))
                    {
                      this.DictKanzMitarbeiter.Add(spalte, j);
                    }
                    j++;
                  }
                  i++;
                }
                else
                {
                  try
                  {
                    int pos;
                    long kanzlei;

                    // A folder name that is not a whole number skips every data row of this file.
                    // The file still counts as read and is deleted after the insert.
                    if (Int64.TryParse(ordnerName, out kanzlei))
                    {
                      konkreterMitarbeiter.Kanzlei = kanzlei;
                    }
                    else
                    {
                      continue;
                    }

                    // MitarbeiterNr is required: without the column, or with a non-numeric value,
                    // the row is dropped. Quotes are removed first, so a quoted 345 parses as 345.
                    if (DictKanzMitarbeiter.TryGetValue("MitarbeiterNr", out pos))
                    {
                      long mitarbeiterNr;

                      if (Int64.TryParse(zeile[pos].Replace("\"", string.Empty), out mitarbeiterNr))
                      {
                        konkreterMitarbeiter.MitarbeiterNr = mitarbeiterNr;
                      }
                      else
                      {
                        continue;
                      }
                    }
                    else
                    {
                      continue;
                    }

                    // The text columns are optional; a missing column leaves the property null.
                    if (this.DictKanzMitarbeiter.TryGetValue("Vorname", out pos))
                    {
                      konkreterMitarbeiter.Vorname = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Nachname", out pos))
                    {
                      konkreterMitarbeiter.Nachname = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("KurzBezeichnung", out pos))
                    {
                      konkreterMitarbeiter.KurzBezeichnung = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("BBSUser", out pos))
                    {
                      konkreterMitarbeiter.BBSUser = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Standort", out pos))
                    {
                      konkreterMitarbeiter.Standort = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Team", out pos))
                    {
                      konkreterMitarbeiter.Team = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Kostenstelle", out pos))
                    {
                      konkreterMitarbeiter.Kostenstelle = zeile[pos].Replace("\"", string.Empty);
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Eintritt", out pos))
                    {
                      DateTime dtmEintritt;

                      // Dates are parsed with the current culture after quotes are removed. If a
                      // date does not parse, the default date stays.
                      if (DateTime.TryParse(zeile[pos].Replace("\"", string.Empty), out dtmEintritt))
                      {
                        konkreterMitarbeiter.Eintritt = (DateTime)dtmEintritt;
                      }
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("Austritt", out pos))
                    {
                      DateTime dtmAustritt;

                      if (DateTime.TryParse(zeile[pos].Replace("\"", string.Empty), out dtmAustritt))
                      {
                        konkreterMitarbeiter.Austritt = (DateTime)dtmAustritt;
                      }
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("StundensatzIntern", out pos))
                    {
                      double stundensatzIntern;

                      // double.TryParse uses the current culture, so the machine's settings decide
                      // whether a comma or a point is the decimal separator.
                      if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out stundensatzIntern))
                      {
                        konkreterMitarbeiter.StundensatzIntern = Math.Round(stundensatzIntern, 2);
                      }
                    }

                    if (this.DictKanzMitarbeiter.TryGetValue("StundensatzExtern", out pos))
                    {
                      double stundensatzExtern;

                      if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out stundensatzExtern))
                      {
                        konkreterMitarbeiter.StundensatzExtern = Math.Round(stundensatzExtern, 2);
                      }
                    }

                    konkreterMitarbeiter.OrgId = faktoren.OrgId;
                    konkreterMitarbeiter.OrgIdName = faktoren.OrgIdName;

                    // Example: OrgIdName ABC, Kanzlei 1001 and MitarbeiterNr 345 give
                    // MitarbeiterId "ABC_1001 - 345" and KanzleiId "ABC_1001".
                    konkreterMitarbeiter.MitarbeiterId = string.Format("{0}_{1} - {2}", faktoren.OrgIdName, konkreterMitarbeiter.Kanzlei, konkreterMitarbeiter.MitarbeiterNr);
                    konkreterMitarbeiter.KanzleiId = faktoren.OrgIdName + "_" + konkreterMitarbeiter.Kanzlei;

                    if (konkreterMitarbeiter != null && lstKanzMa != null)
                    {
                      // Duplicates are matched by MitarbeiterId across all files read so far. The
                      // first row is kept and later ones are only logged. Each check scans the
                      // whole list.
                      bool existiert = lstKanzMa.OfType<KanzleiMitarbeiter>().Any(km => km.MitarbeiterId == konkreterMitarbeiter.MitarbeiterId);
                      if (!existiert)
                      {
                        lstKanzMa.Add(konkreterMitarbeiter);
                      }
                      else
                      {
                        ErrorLogger.Log("Mitarbeiternummer " + konkreterMitarbeiter.MitarbeiterNr + " mehrfach in ADDISON vorhanden.");
                      }
                    }
                  }
                  catch (Exception ex) 
                  {
                    ;
                  }
                }
              }

              lstGeleseneDateien.Add(text_File);
            }
            catch (Exception ex)
            {
              // A failing file is logged and stays on disk. Rows it added before the failure
              // remain in the list and are inserted with the others.
              if (Statics.ApplicationRunOnpremise)
              {
                MessageBox.Show(ex.Message, "datatablemitarbeiter");
              }

              ErrorLogger.Log("Fehler: ", ex);
            }
          }


            // Starts true, so when no row was collected no insert runs and the files that were
            // read are still deleted.
            bool gespeichert = true;
            if (lstKanzMa != null)
            {
              if (lstKanzMa.Count > 0)
              {
                #region BulkInsert: KanzMitarbeiter
                BulkInsert2 bulkInsert2 = new BulkInsert2 { database = strSqlDbo, user = strSqlUser, password = strSqlPassword, server = strSqlServer };
                // One insert covers all files, and its result alone decides whether the source
                // files are deleted.
                gespeichert = bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzMa, "KanzMitarbeiter");

              // The list is replaced by an empty one whether or not the insert succeeded, so the
              // caller gets an empty list whenever rows were collected.
              lstKanzMa.TrimExcess();
              lstKanzMa.Clear();
              lstKanzMa = null;
              lstKanzMa = new List<IDataItem>();
              #endregion
            }
          }

          foreach (string text_File in lstGeleseneDateien)
          {
              #region Skript: Datei löschen

              // The file is deleted even if some of its rows were skipped, but only after the bulk
              // insert above has succeeded.
              if (gespeichert && File.Exists(text_File))
              {
                try
                {
                  File.Delete(text_File);
                }
                catch (Exception ex)
                {
                  if (Statics.ApplicationRunOnpremise)
                  {
                    MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                  }

                  ErrorLogger.Log("Fehler: ", ex);
                }
              }


              // The companion name comes from the source name: datatablemitarbeiter.csv gives
              // datatablemitarbeiter-konvertiert.csv in the same folder. It is deleted whether or
              // not the insert succeeded.
              string dir = Path.GetDirectoryName(text_File);
              // neu erstellte Datei löschen
              string zieldatei = "";
              FileInfo file = new FileInfo(text_File);
              zieldatei = file.Name.Replace(".csv", string.Empty) + "-konvertiert" + ".csv";
              if (File.Exists(Path.Combine(dir, zieldatei)))
              {
                try
                {
                  File.Delete(Path.Combine(dir, zieldatei));
                }
                catch (Exception ex)
                {
                  if (Statics.ApplicationRunOnpremise)
                  {
                    MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                  }

                  ErrorLogger.Log("Fehler: ", ex);
                }
              }
            #endregion
          }
          #endregion
        }
        else
        {
          MessageBox.Show(faktoren.Path_AddisonData, "Pfad nicht gefunden");
        }
      }

      return lstKanzMa;
    }
    #endregion
  }
}
