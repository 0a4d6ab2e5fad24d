/*
 * Reads every datatablerechnungen.csv below the configured data folder and bulk-inserts the
 * invoice rows into KanzRechnungsausgangsbuch. For each file, Get_Kanzlei_Rechnungsausgangsbuch
 * maps the header row to column indexes in DictRab. It turns each data row into a KanzleiRab, with
 * the office number taken from the parent folder. Rows are sent in batches while reading when
 * batching is enabled, and the rest in one final insert. Each "-konvertiert" companion is deleted
 * right after its file is read, while source files wait until every insert has succeeded. Date
 * parts such as RgDatum_Jahr are computed from RgDatum on each read.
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
  /// One row of KanzRechnungsausgangsbuch. The instance that runs the method holds the column map,
  /// while each parsed row is a new instance.
  /// </summary>
  public class KanzleiRab : IDataItem
  {
    #region Constructors

    public KanzleiRab()
      : base()
    {
      ;
    }

    #endregion
    #region Properties
    public double Brutto
    {
      get;
      set;
    }
    public long DebitorFibu
    {
      get;
      set;
    }
    public long Kanzlei
    {
      get;
      set;
    }
    public long Mandant
    {
      get;
      set;
    }
    public string Name1
    {
      get;
      set;
    }
    public double Netto
    {
      get;
      set;
    }
    public double Postpauschale
    {
      get;
      set;
    }
    public DateTime FkRgDatum
    {
      get
      {
        // Returns RgDatum unchanged; it has no value of its own.
        return RgDatum;
      }
    }
    public int RgDatum_Jahr 
    { 
      get 
      {
        // Read from RgDatum on each access, together with month and day, so changing RgDatum
        // changes all three. With the default date they give the parts of the OLE Automation base
        // date.
        return Convert.ToInt32(RgDatum.Year);
      } 
    }

    public int RgDatum_Monat
    {
      get
      {
        return Convert.ToInt32(RgDatum.Month);
      }
    }

    public int RgDatum_Tag
    {
      get
      {
        return Convert.ToInt32(RgDatum.Day);
      }
    }
    /// <summary>
    /// Initiales Rechnungsdatum.
    /// </summary>
    public DateTime RgDatum
    {
      // Starts at DateTime.FromOADate(0). It keeps that value when the column is missing, the
      // value does not parse, or the parsed year is 1753 or earlier.
      get;
      set;
    } = DateTime.FromOADate(0);
    public long RgNr
    {
      get;
      set;
    }
    public double Steuer
    {
      get;
      set;
    }
    public string Status
    {
      get;
      set;
    }
    public string Versandweg
    {
      get;
      set;
    }
    /// <summary>
    /// Exportdatum der Excel-Export-Datei.
    /// </summary>
    public DateTime Exportdatum
    {
      // Set to DateTime.Now when an instance is built, so each row has its own parse time.
      get;
      private set;
    } = DateTime.Now;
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
    /// <summary>
    /// Filled only by the parsing method. OrgIdName ABC with Mandant 4711 and Kanzlei 1001 gives
    /// MandantId "ABC_4711" and KanzleiId "ABC_1001".
    /// </summary>
    public string MandantId
    {
      get;
      private set;
    }
    public string KanzleiId
    {
      get;
      private set;
    }
    public string Nr_Name1
    {
      get;
      private set;
    }
    /// <summary>
    /// Header name to column index for the file being read. A repeated name keeps its first
    /// position, and lookups are case-sensitive.
    /// </summary>
    private Dictionary<string, int> DictRab
    {
      get;
      set;
    }
    #endregion
    #region Methods

    public List<IDataItem> Get_Kanzlei_Rechnungsausgangsbuch(
      GallaNex gallaNex,
      Faktoren faktoren)
    {
      // The first row of each file is read as that file's header; the counter and the column map
      // are set back for each file.
      int i = 0;
      this.DictRab = new Dictionary<string, int>();
      List<IDataItem> lstKanzRab = new List<IDataItem>();
      // Holds files whose rows were all processed. They are deleted only after the last insert.
      List<string> lstFilesToDelete = new List<string>();
      {
        string strSqlServer = faktoren.SqlServer;
        string strSqlDbo = faktoren.SqlDbo;
        string strSqlUser = faktoren.SqlUser;
        string strSqlPassword = faktoren.SqlPassword;

        // The connection values pass through Profile.Base64Decode before they are given to
        // BulkInsert2.
        strSqlServer = Profile.Base64Decode(strSqlServer);
        strSqlDbo = Profile.Base64Decode(strSqlDbo);
        strSqlUser = Profile.Base64Decode(strSqlUser);
        strSqlPassword = Profile.Base64Decode(strSqlPassword);

        #region Prepare data

        // Path_AddisonData must exist: there is no existence check, so EnumerateFiles throws and
        // the exception leaves the method.
        List<string> lst_directoryFiles = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablerechnungen.csv".ToLower(), SearchOption.AllDirectories).ToList<string>();
        // Combined with &= after every insert, so one failed batch keeps it false for the rest of
        // the run and blocks all source deletions.
        bool gespeichert = true;

        foreach (string text_File in lst_directoryFiles)
        {
          try
          {
            string str = text_File;
            i = 0;
            this.DictRab = new Dictionary<string, int>();
            // Splits each line at ';' using code page 1252. The first row is the header.
            List<string[]> lst_testumrechnung = Faktoren.PrepareData(str, new string[] { ";" }, Encoding.GetEncoding(1252));

            DirectoryInfo dirInfo = new DirectoryInfo(text_File);
            dirInfo = dirInfo.Parent;
            string ordnerName = dirInfo.Name;

            foreach (string[] zeile in lst_testumrechnung)
            {
              KanzleiRab konkreteRechnung = new KanzleiRab();

              if (i == 0)
              {
                int j = 0;
                foreach (string spalte in zeile)
                {
                  if (!this.DictRab.ContainsKey(spalte))
                  {
                    this.DictRab.Add(spalte, j);
                  }
                  j++;
                }
                i++;
              }
              else
              {
                long kanzlei;
                // The office number comes from the parent folder name. A non-numeric name skips
                // every data row of the file, which is still queued for deletion.
                if (Int64.TryParse(ordnerName, out kanzlei))
                {
                  konkreteRechnung.Kanzlei = kanzlei;
                }
                else
                {
                  continue;
                }

                int pos;
                // MandantNr is required: a missing column or a non-numeric value, after quotes are
                // removed, drops the row.
                if (this.DictRab.TryGetValue("MandantNr", out pos))
                {
                  long MandantNr;
                  if (Int64.TryParse(zeile[pos].Replace("\"", string.Empty), out MandantNr))
                  {
                    konkreteRechnung.Mandant = MandantNr;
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

                if (this.DictRab.TryGetValue("RechnungsNr", out pos))
                {
                  // An empty or non-numeric value leaves the number at 0.
                  long rgNr;
                  if (Int64.TryParse(zeile[pos].Replace("\"", string.Empty), out rgNr))
                  {
                    konkreteRechnung.RgNr = rgNr;
                  }
                }

                if (this.DictRab.TryGetValue("RechnungsDatum", out pos))
                {
                  DateTime rechnungsdatum;
                  if (DateTime.TryParse(zeile[pos].Replace("\"", string.Empty), out rechnungsdatum))
                  {
                    konkreteRechnung.RgDatum = (DateTime)rechnungsdatum;
                    // A parsed year of 1753 or earlier, such as year 1, is replaced by the base
                    // date; 1754 is kept.
                    if (!(konkreteRechnung.RgDatum.Year > 1753))
                    {
                      konkreteRechnung.RgDatum = DateTime.FromOADate(0);
                    }
                  }
                }

                if (this.DictRab.TryGetValue("DebitorNr", out pos))
                {
                  long debitorNr;
                  if (Int64.TryParse(zeile[pos].Replace("\"", string.Empty), out debitorNr))
                  {
                    konkreteRechnung.DebitorFibu = debitorNr;
                  }
                }

                if (this.DictRab.TryGetValue("Mandant", out pos))
                {
                  konkreteRechnung.Name1 = zeile[pos].Replace("\"", string.Empty);
                }

                // For the four amounts, a value that fails to parse under the current culture
                // becomes 0, and a missing column leaves 0. A parsed value is rounded to two
                // places, so 19.004 becomes 19.
                if (this.DictRab.TryGetValue("Gebühr", out pos))
                {
                  double gebuehr;

                  if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out gebuehr))
                  {
                    konkreteRechnung.Netto = Math.Round(gebuehr, 2);
                  }
                  else
                  {
                    konkreteRechnung.Netto = 0.0d;
                  }
                }

                if (this.DictRab.TryGetValue("UStBetrag", out pos))
                {
                  double ustBetrag;

                  if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out ustBetrag))
                  {
                    konkreteRechnung.Steuer = Math.Round(ustBetrag, 2);
                  }
                  else
                  {
                    konkreteRechnung.Steuer = 0.0d;
                  }
                }

                if (this.DictRab.TryGetValue("Rechnungsbetrag", out pos))
                {
                  double rechnungsbetrag;

                  if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out rechnungsbetrag))
                  {
                    konkreteRechnung.Brutto = Math.Round(rechnungsbetrag, 2);
                  }
                  else
                  {
                    konkreteRechnung.Brutto = 0.0d;
                  }
                }

                if (this.DictRab.TryGetValue("Postpauschale", out pos))
                {
                  double postpauschale;

                  if (double.TryParse(zeile[pos].Replace("\"", string.Empty), out postpauschale))
                  {
                    konkreteRechnung.Postpauschale = Math.Round(postpauschale, 2);
                  }
                  else
                  {
                    konkreteRechnung.Postpauschale = 0.0d;
                  }
                }

                // This block must come after the amounts. For a status equal to storniert,
                // ignoring case, all four amounts already set are multiplied by 0, so a cancelled
                // invoice is stored with zero values. Reading the amounts afterwards would fill
                // them again.
                if (this.DictRab.TryGetValue("Status", out pos))
                {
                  konkreteRechnung.Status = zeile[pos].Replace("\"", string.Empty);
                  if (konkreteRechnung.Status.ToLower().Equals("storniert"))
                  {
                    konkreteRechnung.Netto = konkreteRechnung.Netto * 0;
                    konkreteRechnung.Steuer = konkreteRechnung.Steuer * 0;
                    konkreteRechnung.Brutto = konkreteRechnung.Brutto * 0;
                    konkreteRechnung.Postpauschale = konkreteRechnung.Postpauschale * 0;
                  }
                }

                if (this.DictRab.TryGetValue("Versandweg", out pos))
                {
                  konkreteRechnung.Versandweg = zeile[pos].Replace("\"", string.Empty);
                }

                konkreteRechnung.OrgId = faktoren.OrgId;
                konkreteRechnung.OrgIdName = faktoren.OrgIdName;

                konkreteRechnung.MandantId = faktoren.OrgIdName + "_" + konkreteRechnung.Mandant;
                konkreteRechnung.KanzleiId = faktoren.OrgIdName + "_" + konkreteRechnung.Kanzlei;
                // With Mandant 4711 and Name1 Nord this gives "4711 - Nord". A missing Mandant
                // column leaves Name1 null, giving "4711 - ".
                konkreteRechnung.Nr_Name1 = string.Format("{0} - {1}", konkreteRechnung.Mandant, konkreteRechnung.Name1);

                if (lstKanzRab != null)
                {
                  lstKanzRab.Add(konkreteRechnung);

                  // With BatchSizeAktiviert set and BatchSizeValueInsert at 1000, the 1001st row
                  // triggers an insert and the list starts again empty. A batch can therefore hold
                  // rows of several files, and one file's rows can span batches.
                  if (lstKanzRab.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                  {
                    #region BulkInsert
                    BulkInsert2 bulkInsert2 = new BulkInsert2 { database = strSqlDbo, user = strSqlUser, password = strSqlPassword, server = strSqlServer };
                    gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzRab, "KanzRechnungsausgangsbuch");

                    lstKanzRab.TrimExcess();
                    lstKanzRab.Clear();
                    lstKanzRab = null;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    lstKanzRab = new List<IDataItem>();
                    #endregion
                  }
                }
              }
            }

            #region Skript: Datei löschen

            // The source is queued here and deleted only after the final insert has succeeded.
            lstFilesToDelete.Add(text_File);


            // datatablerechnungen.csv gives datatablerechnungen-konvertiert.csv in the same
            // folder. It is deleted here whether or not any insert later succeeds.
            string dir = Path.GetDirectoryName(text_File);
            // neu erstellte Datei löschen
            string zieldatei = "";
            FileInfo file = new FileInfo(str);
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
          catch (Exception ex)
          {
            // A failing file is logged and not queued for deletion. Rows it already added stay in
            // the list and may already have gone out in a batch.
            if (Statics.ApplicationRunOnpremise)
            {
              MessageBox.Show(ex.Message, "datatablerechnungen");
            }

            ErrorLogger.Log("Fehler: ", ex);
          }
        }


        if (lstKanzRab != null)
        {
          if (lstKanzRab.Count > 0)
          {
            #region BulkInsert
            BulkInsert2 bulkInsert2 = new BulkInsert2 { database = strSqlDbo, user = strSqlUser, password = strSqlPassword, server = strSqlServer };
            // Sends whatever remains after the last batch, or everything when batching is off.
            gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzRab, "KanzRechnungsausgangsbuch");

            lstKanzRab.TrimExcess();
            lstKanzRab.Clear();
            // After this insert the variable is null, so the method returns null. It returns an
            // empty list when nothing was left to send, including when no rows were read.
            lstKanzRab = null;
            GC.Collect();
            GC.WaitForPendingFinalizers();
            #endregion
          }
        }

        // A failed insert keeps every file, since a batch can hold rows of several files.
        foreach (string fileToDelete in lstFilesToDelete)
        {
          if (gespeichert && File.Exists(fileToDelete))
          {
            try
            {
              File.Delete(fileToDelete);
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
        }
        #endregion
      }

      return lstKanzRab;
    }
    #endregion
  }
}
