/*
 * Loads payroll status rows from semicolon-separated text files into LohnStatus objects and
 * bulk-inserts them into a SQL table named LohnStatus. Get_LohnStatus takes the data folder, the
 * year range and the connection settings from a Faktoren object. It reads each file's header row
 * into a map from column name to position, then builds one object per data row and turns status
 * codes into German text labels. Rows whose billing year is outside the configured range are
 * dropped. Rows are inserted one file at a time, and the working list is replaced after each
 * insert so that no row is sent twice.
 */
namespace TelroVo.DataCube.DALTETEC
{
  using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Linq;
  using System.Runtime.InteropServices;
  using System.Text;

  using TelroVo.DataCube.Parameter;

  /// <summary>
  /// Each instance serves two roles: it runs Get_LohnStatus, and it is the record type for one data
  /// row. Only code inside this class can set the properties, so a row's values come only from
  /// Get_LohnStatus.
  /// </summary>
  public class LohnStatus : IDataDALTETEC
    {
    /// <summary>
    /// Get_LohnStatus creates a fresh instance with this constructor for every data row. The Dict
    /// of such a row object is never assigned and stays null.
    /// </summary>
    public LohnStatus() { }

    /// <summary>
    /// This is filled from the "Mandant" column. It stays 0 when the value does not parse, and the
    /// row is still kept.
    /// </summary>
    public int Mandant { get; private set; }

    private DateTime _abrMonat = new DateTime(1899, 12, 30);

    public DateTime AbrMonat
      {
      get { return _abrMonat; }
      private set { _abrMonat = value; }
      }

    public int AbrMonat_Year { get; private set; }

    public int AbrMonat_Month { get; private set; }

    private string _aktion_Undefiniert = string.Empty;

    public string Aktion_Undefiniert
      {
      get { return _aktion_Undefiniert; }
      private set { _aktion_Undefiniert = value; }
      }

    private string _manuell = string.Empty;

    public string Manuell
      {
      get { return _manuell; }
      private set { _manuell = value; }
      }

    private string _abrechnung = string.Empty;

    public string Abrechnung
      {
      get { return _abrechnung; }
      private set { _abrechnung = value; }
      }

    private string _eLO2 = string.Empty;

    public string ELO2
      {
      get { return _eLO2; }
      private set { _eLO2 = value; }
      }

    private string _beitragsmeldungBNZ = string.Empty;

    public string BeitragsmeldungBNZ
      {
      get { return _beitragsmeldungBNZ; }
      private set { _beitragsmeldungBNZ = value; }
      }

    private string _beitragsmeldungBNV = string.Empty;

    public string BeitragsmeldungBNV
      {
      get { return _beitragsmeldungBNV; }
      private set { _beitragsmeldungBNV = value; }
      }

    private string _dEUEVMeldung = string.Empty;

    public string DEUEVMeldung
      {
      get { return _dEUEVMeldung; }
      private set { _dEUEVMeldung = value; }
      }

    private string _aAGAntrag = string.Empty;

    public string AAGAntrag
      {
      get { return _aAGAntrag; }
      private set { _aAGAntrag = value; }
      }

    private string _zahlstellenMeldung = string.Empty;

    public string ZahlstellenMeldung
      {
      get { return _zahlstellenMeldung; }
      private set { _zahlstellenMeldung = value; }
      }

    private string _zVKMeldung = string.Empty;

    public string ZVKMeldung
      {
      get { return _zVKMeldung; }
      private set { _zVKMeldung = value; }
      }

    private string _zVKMeldungMaler = string.Empty;

    public string ZVKMeldungMaler
      {
      get { return _zVKMeldungMaler; }
      private set { _zVKMeldungMaler = value; }
      }

    private string _buchungsbeleg = string.Empty;

    public string Buchungsbeleg
      {
      get { return _buchungsbeleg; }
      private set { _buchungsbeleg = value; }
      }

    private string _verdiensterhebung = string.Empty;

    public string Verdiensterhebung
      {
      get { return _verdiensterhebung; }
      private set { _verdiensterhebung = value; }
      }

    private string _zahlung_AN = string.Empty;

    public string Zahlung_AN
      {
      get { return _zahlung_AN; }
      private set { _zahlung_AN = value; }
      }

    private string _zahlung_Finanzamt = string.Empty;

    public string Zahlung_Finanzamt
      {
      get { return _zahlung_Finanzamt; }
      private set { _zahlung_Finanzamt = value; }
      }

    private string _zahlung_Krankenkasse = string.Empty;

    public string Zahlung_Krankenkasse
      {
      get { return _zahlung_Krankenkasse; }
      private set { _zahlung_Krankenkasse = value; }
      }

    private string _zahlung_ZVK = string.Empty;

    public string Zahlung_ZVK
      {
      get { return _zahlung_ZVK; }
      private set { _zahlung_ZVK = value; }
      }

    private string _stateZahlFormGehalt = string.Empty;

    public string StateZahlFormGehalt
      {
      get { return _stateZahlFormGehalt; }
      private set { _stateZahlFormGehalt = value; }
      }

    private string _stateZahlFormVWL = string.Empty;

    public string StateZahlFormVWL
      {
      get { return _stateZahlFormVWL; }
      private set { _stateZahlFormVWL = value; }
      }

    private string _stateZahlFormDauerauftrag = string.Empty;

    public string StateZahlFormDauerauftrag
      {
      get { return _stateZahlFormDauerauftrag; }
      private set { _stateZahlFormDauerauftrag = value; }
      }

    private string _stateZahlFormPfaendung = string.Empty;

    public string StateZahlFormPfaendung
      {
      get { return _stateZahlFormPfaendung; }
      private set { _stateZahlFormPfaendung = value; }
      }

    private string _stateZahlFormAbschlag = string.Empty;

    public string StateZahlFormAbschlag
      {
      get { return _stateZahlFormAbschlag; }
      private set { _stateZahlFormAbschlag = value; }
      }

    private string _stateZahlFormKKBeitrag = string.Empty;

    public string StateZahlFormKKBeitrag
      {
      get { return _stateZahlFormKKBeitrag; }
      private set { _stateZahlFormKKBeitrag = value; }
      }

    private string _stateZahlFormZVKULAK = string.Empty;

    public string StateZahlFormZVKULAK
      {
      get { return _stateZahlFormZVKULAK; }
      private set { _stateZahlFormZVKULAK = value; }
      }

    private string _stateZahlFormZVKOFD = string.Empty;

    public string StateZahlFormZVKOFD
      {
      get { return _stateZahlFormZVKOFD; }
      private set { _stateZahlFormZVKOFD = value; }
      }

    private string _stateZahlFormZVKAllg = string.Empty;

    public string StateZahlFormZVKAllg
      {
      get { return _stateZahlFormZVKAllg; }
      private set { _stateZahlFormZVKAllg = value; }
      }

    private string _stateZahlFormGruppenunfallFirma = string.Empty;

    public string StateZahlFormGruppenunfallFirma
      {
      get { return _stateZahlFormGruppenunfallFirma; }
      private set { _stateZahlFormGruppenunfallFirma = value; }
      }

    private string _stateZahlFormFALohnsteuer = string.Empty;

    public string StateZahlFormFALohnsteuer
      {
      get { return _stateZahlFormFALohnsteuer; }
      private set { _stateZahlFormFALohnsteuer = value; }
      }

    private string _stateZahlFormWertguthaben = string.Empty;

    public string StateZahlFormWertguthaben
      {
      get { return _stateZahlFormWertguthaben; }
      private set { _stateZahlFormWertguthaben = value; }
      }

    private string _stateZahlFormAuslSV = string.Empty;

    public string StateZahlFormAuslSV
      {
      get { return _stateZahlFormAuslSV; }
      private set { _stateZahlFormAuslSV = value; }
      }

    private string _meldungGeruestbau = string.Empty;

    public string MeldungGeruestbau
      {
      get { return _meldungGeruestbau; }
      private set { _meldungGeruestbau = value; }
      }

    /// <summary>
    /// Unlike most string fields here, this has no initializer. It stays null when the column is
    /// missing or its value is not an integer, and it becomes "" for an integer that has no label.
    /// </summary>
    private string _lStAnmeldung;

    public string LStAnmeldung
      {
      get { return _lStAnmeldung; }
      private set { _lStAnmeldung = value; }
      }

    private string _lStBescheinigung;

    public string LStBescheinigung
      {
      get { return _lStBescheinigung; }
      private set { _lStBescheinigung = value; }
      }
    private string _beitragsmeldung;

    public string Beitragsmeldung
      {
      get { return _beitragsmeldung; }
      private set { _beitragsmeldung = value; }
      }

    private string _uploadPZ = string.Empty;

    public string UploadPZ
      {
      get { return _uploadPZ; }
      private set { _uploadPZ = value; }
      }

    private string _meldungBAUDD = string.Empty;

    public string MeldungBAUDD
      {
      get { return _meldungBAUDD; }
      private set { _meldungBAUDD = value; }
      }

    private string _lohnnachweis = string.Empty;

    public string Lohnnachweis
      {
      get { return _lohnnachweis; }
      private set { _lohnnachweis = value; }
      }

    /// <summary>
    /// OrgId, OrgIdName and MandantId are copied or built from Faktoren for every kept row, not
    /// read from the file.
    /// </summary>
    private string _orgId;

    public string OrgId
      {
      get { return _orgId; }
      private set { _orgId = value; }
      }

    private string _orgIdName;

    public string OrgIdName
      {
      get { return _orgIdName; }
      private set { _orgIdName = value; }
      }

    private string _mandantId;

    public string MandantId
      {
      get { return _mandantId; }
      private set { _mandantId = value; }
      }

    private DateTime _exportdatum;

    public DateTime Exportdatum
      {
      get { return _exportdatum; }
      private set { _exportdatum = value; }
      }

    /// <summary>
    /// This maps header text to column index for the file currently being read. It lives on the
    /// instance that runs Get_LohnStatus, and each call replaces it with a new map.
    /// </summary>
    private Dictionary<string, int> Dict { get; set; }

    /// <summary>
    /// The method returns the working list. After each file that yields rows, that list has already
    /// been bulk-inserted and replaced by an empty one. The Faktoren fields used here are the
    /// connection settings, Lohn_AnzahlVorjahre, Lohn_JuengstesJahr, Path_DaltetecLohn_Data, OrgId
    /// and OrgIdName.
    /// </summary>
    public List<IDataDALTETEC> Get_LohnStatus(FactoryDALTETEC factoryDALTETEC, Faktoren faktoren)
      {
      List<IDataDALTETEC> lohnStatusList = new List<IDataDALTETEC>();
      int count = 0;
      Dict = new Dictionary<string, int>();

      // The connection values are passed through Profile.Base64Decode before use. They are used
      // only for the bulk insert after each file.
      string Server = Profile.Base64Decode(faktoren.SqlServer);
      string Dbo = Profile.Base64Decode(faktoren.SqlDbo);
      string User = Profile.Base64Decode(faktoren.SqlUser);
      string Password = Profile.Base64Decode(faktoren.SqlPassword);

      //Und die Jahre der letzten Monate mitgeben.
      List<int> jahre = new List<int>();
      // The loop runs from 0 up to and including Lohn_AnzahlVorjahre. For example, newest year
      // 2024 with 2 prior years gives 2024, 2023 and 2022. Rows of other years are skipped.
      for(count = 0; count <= faktoren.Lohn_AnzahlVorjahre; count++)
        {
        jahre.Add(faktoren.Lohn_JuengstesJahr - count);
        }

      // count is reused as the header flag. It is reset here after the year loop and again before
      // each file.
      count = 0;

      List<string> lohnDatafiles = new List<string>();

      try
        {
        // When the folder does not exist, the method returns an empty list and logs nothing.
        if(Directory.Exists(faktoren.Path_DaltetecLohn_Data))
          {
          // Only files named exactly datacubelohnstatus.txt are loaded, at any depth below the
          // data folder.
          lohnDatafiles = Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubelohnstatus.txt", SearchOption.AllDirectories).ToList();
          if(lohnDatafiles.Count > 0)
            {
            foreach(string lohnDatafile in lohnDatafiles)
              {
              try
                {
                count = 0;
                // Clearing the map keeps one file's column positions from leaking into the next
                // file, whose columns may be in a different order.
                Dict.Clear();
                String[] separator = new String[] { ";" };
                // Code page 1252 is handed to PrepareData, so each file is read with that
                // encoding.
                Encoding enc = Encoding.GetEncoding(1252); // ANSI encoding of Windows
                // Each item yielded by PrepareData is indexed as an array of field strings, in the
                // same order as the header fields.
                foreach(var arrayValue in Faktoren.PrepareData(lohnDatafile, separator, enc))
                  {
                  LohnStatus lohnStatus = new LohnStatus();
                  // count and the column map are reset for each file, so the first row of every
                  // file builds that file's own column map.
                  if(count == 0)
                    {
                    int feldCount = 0;
                    foreach(var item in arrayValue)
                      {
                      // When a header name repeats, the first position is kept, but feldCount
                      // still advances. For example, the header A;B;A;C maps A=0, B=1 and C=3.
                      if(!(Dict.ContainsKey(item)))
                        {
                        Dict.Add(item, feldCount);
                        }
                      feldCount++;
                      }
                    count = count + 1;
                    }
                  else
                    {
                    int feldindex;
                    // The lookups are nested, so a file without a Mandant, AbrMonat_Year or
                    // AbrMonat_Month column adds no rows at all. When a row is shorter than the
                    // header, indexing it throws. The catch below then logs the error and skips
                    // the rest of that file.
                    if(Dict.TryGetValue("Mandant", out feldindex))
                      {
                      // Removing the double quotes lets quoted fields such as "12" parse as 12.
                      if(Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out int tmp)) { lohnStatus.Mandant = tmp; }
                      if(Dict.TryGetValue("AbrMonat_Year", out feldindex))
                        {
                        // When the year does not parse, it stays 0, and the year filter below then
                        // drops the row unless 0 is in the year list.
                        if(Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out tmp)) { lohnStatus.AbrMonat_Year = tmp; }
                        if(Dict.TryGetValue("AbrMonat_Month", out feldindex))
                          {
                          // Builds the first day of the given month and year. AbrMonat keeps its
                          // default of 30.12.1899 when the month value fails to parse or the month
                          // or year is out of range.
                          if(Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out tmp)) { lohnStatus.AbrMonat_Month = tmp; if(tmp >= 1 && tmp <= 12 && lohnStatus.AbrMonat_Year >= 1 && lohnStatus.AbrMonat_Year <= 9999) { lohnStatus.AbrMonat = new DateTime(lohnStatus.AbrMonat_Year, tmp, 1); } }

                          // Parsing first and then calling ToString normalizes the code before the
                          // switch. For example, "02" and " 2" both parse to 2, become "2", and
                          // map to "komplett erledigt". A code such as 7 maps to "".
                          if(Dict.TryGetValue("LStAnmeldung", out feldindex) && Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out tmp))
                            {
                            lohnStatus.LStAnmeldung = tmp.ToString();
                            switch(lohnStatus.LStAnmeldung)
                              {
                              case "0":
                                lohnStatus.LStAnmeldung = "unerledigt";
                                break;
                              case "1":
                                lohnStatus.LStAnmeldung = "teilweise erledigt";
                                break;
                              case "2":
                                lohnStatus.LStAnmeldung = "komplett erledigt";
                                break;
                              case "9":
                                lohnStatus.LStAnmeldung = "nicht benötigt";
                                break;
                              default:
                                lohnStatus.LStAnmeldung = "";
                                break;
                              }
                            }
                          // This uses the same 0/1/2/9 mapping as LStAnmeldung. An unparseable
                          // value leaves the property null.
                          if(Dict.TryGetValue("LStBescheinigung", out feldindex) && Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out tmp))
                            {
                            lohnStatus.LStBescheinigung = tmp.ToString();
                            switch(lohnStatus.LStBescheinigung)
                              {
                              case "0":
                                lohnStatus.LStBescheinigung = "unerledigt";
                                break;
                              case "1":
                                lohnStatus.LStBescheinigung = "teilweise erledigt";
                                break;
                              case "2":
                                lohnStatus.LStBescheinigung = "komplett erledigt";
                                break;
                              case "9":
                                lohnStatus.LStBescheinigung = "nicht benötigt";
                                break;
                              default:
                                lohnStatus.LStBescheinigung = "";
                                break;
                              }
                            }
                          // This uses the same mapping again. It fills Beitragsmeldung and leaves
                          // BeitragsmeldungBNZ and BeitragsmeldungBNV as they are.
                          if(Dict.TryGetValue("Beitragsmeldung", out feldindex) && Int32.TryParse(arrayValue[feldindex].Replace("\"", string.Empty), out tmp))
                            {
                            lohnStatus.Beitragsmeldung = tmp.ToString();
                            switch(lohnStatus.Beitragsmeldung)
                              {
                              case "0":
                                lohnStatus.Beitragsmeldung = "unerledigt";
                                break;
                              case "1":
                                lohnStatus.Beitragsmeldung = "teilweise erledigt";
                                break;
                              case "2":
                                lohnStatus.Beitragsmeldung = "komplett erledigt";
                                break;
                              case "9":
                                lohnStatus.Beitragsmeldung = "nicht benötigt";
                                break;
                              default:
                                lohnStatus.Beitragsmeldung = "";
                                break;
                              }
                            }
                          //Immer dazusetzen:
                          lohnStatus.OrgId = faktoren.OrgId;
                          lohnStatus.OrgIdName = faktoren.OrgIdName;
                          // Joins the organization name and the parsed Mandant with an underscore.
                          // For example, OrgIdName "Nord" and Mandant 12 give "Nord_12". When
                          // Mandant did not parse, the result ends in "_0".
                          lohnStatus.MandantId = faktoren.OrgIdName + "_" + lohnStatus.Mandant;
                          // Each row gets its own timestamp from the local clock, so rows of one
                          // file can differ by a little.
                          lohnStatus.Exportdatum = DateTime.Now;
                          // The filter runs after all fields are set. A skipped row is built fully
                          // and then discarded.
                          if(!jahre.Contains(lohnStatus.AbrMonat_Year)) { continue; }
                          lohnStatusList.Add(lohnStatus);
                          }
                        }
                      }
                    }
                  }
                }

              catch(Exception ex) { ErrorLogger.Log("LohnStatus", ex); }

              // This block sits outside the per-file try. Rows parsed before a read error in a
              // file are still inserted, but an exception thrown by the insert reaches the outer
              // catch and stops all remaining files.
              if(lohnStatusList != null && lohnStatusList.Count > 0)
                {
                // A new inserter is built for each file from the connection values decoded at the
                // start.
                BulkinsertDALTETEC bulkinsertDALTETEC = new BulkinsertDALTETEC
                  {
                  Dbo = Dbo,
                  User = User,
                  Password = Password,
                  Server = Server
                  };
                bulkinsertDALTETEC.BulkInsert_To_SqlDatabase(lohnStatusList, "LohnStatus");
                lohnStatusList.TrimExcess();
                // The old list is emptied and replaced with a new one, so the next file's insert
                // holds only that file's rows.
                lohnStatusList.Clear();
                lohnStatusList = null;
                lohnStatusList = new List<IDataDALTETEC>();
                }

              }
            }
          }
        }

      catch(Exception ex) { ErrorLogger.Log("LohnStatus", ex); return lohnStatusList; }


      // This is reached after all files are processed. The list holds only rows that were not yet
      // inserted, so it is empty whenever every file with rows was inserted.
      return lohnStatusList;
      }
    }
  }
