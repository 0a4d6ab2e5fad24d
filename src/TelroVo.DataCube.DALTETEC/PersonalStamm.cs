/*
 * Loads personnel master data from semicolon-separated text exports into the SQL table
 * StammPersonal. Get_Personalstamm finds every file with one fixed name under a configured folder.
 * For each file it maps the header names to column positions, turns each data row into a
 * PersonalStamm record, and bulk-uploads that file's records before it moves to the next file.
 * Records are keyed by organisation name, Mandant and personnel number, and the loading instance
 * remembers these keys across files and calls. An error inside one file is shown in a message box
 * and the run goes on; any other error is logged and ends the run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// The type plays two roles. Each instance can be one personnel row, whose setters are private
    /// and are filled only inside this class. An instance can also act as the loader, whose
    /// Get_Personalstamm creates a new PersonalStamm for every row. The key dictionary that drops
    /// duplicates lives on the loader instance, so its scope is that object's lifetime.
    /// </summary>
    public class PersonalStamm : IDataDALTETEC
    {
        /// <summary>
        /// Dates default to 30.12.1899, which is also the replacement for any parsed date in year
        /// 1753 or earlier, so "no date" has a single value in the table.
        /// </summary>
        public DateTime Austritt { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// The year, month and day parts are read from Austritt each time they are asked for. For
        /// example, an exit date of 15.03.2021 gives 2021, 3 and 15, and the default gives 1899, 12
        /// and 30. The same pattern holds for the Eintritt, GebDatum, AbrMonatFirst, AbrMonatLast
        /// and AbrZeitpunkt parts.
        /// </summary>
        public int Austritt_Jahr
        {
            get
            {
                return Convert.ToInt32(Austritt.Year);
            }
        }

        public int Austritt_Monat
        {
            get
            {
                return Convert.ToInt32(Austritt.Month);
            }
        }

        public int Austritt_Tag
        {
            get
            {
                return Convert.ToInt32(Austritt.Day);
            }
        }

        /// <summary>
        /// String columns default to an empty string rather than null. A row whose file has no such
        /// column therefore still carries a non-null value into the upload.
        /// </summary>
        public string Email { get; private set; } = string.Empty; 

        /// <summary>
        /// The entry date uses the same 30.12.1899 default and the same replacement for years up to
        /// 1753 as Austritt.
        /// </summary>
        public DateTime Eintritt { get; private set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// For a row whose Eintritt column is missing or cannot be parsed, these parts stay at
        /// 1899, 12 and 30.
        /// </summary>
        public int Eintritt_Jahr
        {
            get
            {
                return Convert.ToInt32(Eintritt.Year);
            }
        }

        public int Eintritt_Monat
        {
            get
            {
                return Convert.ToInt32(Eintritt.Month);
            }
        }

        public int Eintritt_Tag
        {
            get
            {
                return Convert.ToInt32(Eintritt.Day);
            }
        }

        public string Fax { get; private set; } = string.Empty;

        public string Geschlecht { get; private set; } = string.Empty;
        /// <summary>
        /// The birth date follows the same default and replacement rules as Eintritt and Austritt.
        /// </summary>
        public DateTime GebDatum { get; private set; } = new DateTime(1899, 12, 30);
        public int GebDatum_Jahr
        {
            get
            {
                return Convert.ToInt32(GebDatum.Year);
            }
        }

        public int GebDatum_Monat
        {
            get
            {
                return Convert.ToInt32(GebDatum.Month);
            }
        }

        public int GebDatum_Tag
        {
            get
            {
                return Convert.ToInt32(GebDatum.Day);
            }
        }

        /// <summary>
        /// A record only reaches the output after its Mandant has been parsed as an integer, so
        /// every kept record carries a value read from its row.
        /// </summary>
        public int Mandant { get; private set; }

        public string Mobil { get; private set; } = string.Empty;

        public string Name { get; private set; } = string.Empty;

        public string Nation { get; private set; } = string.Empty;

        public string Ort { get; private set; } = string.Empty;

        public string PLZ { get; private set; } = string.Empty;

        /// <summary>
        /// The personnel number is parsed as a long, so leading zeros are lost. For example,
        /// "00042" becomes 42 and shows up as 42 in PersId, DlsId and Nr_Name.
        /// </summary>
        public long PersNummer { get; private set; }
        public string Staatsangeh { get; private set; } = string.Empty;

        public string StammKst { get; private set; } = string.Empty;

        public string Strasse { get; private set; } = string.Empty;

        public string Telefon { get; private set; } = string.Empty;

        public string Vorname { get; private set; } = string.Empty;

        public string Familienstand { get; private set; } = string.Empty;

        public string Konfession { get; private set; } = string.Empty;

        public string KonfessionEG { get; private set; } = string.Empty;

        public string Kirchensteuerpflicht { get; private set; } = string.Empty;

        // Monatsabrechnungen

        public DateTime AbrMonatFirst { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// With all defaults, AbrMonatFirst gives year 1899 and month 12. These match AbrMonatLast
        /// for a row without payroll month columns, although the underlying days differ: 30 here
        /// against 1 there.
        /// </summary>
        public int AbrMonatFirst_Year
        {
            get
            {
                return Convert.ToInt32(AbrMonatFirst.Year);
            }
        }

        public int AbrMonatFirst_Month
        {
            get
            {
                return Convert.ToInt32(AbrMonatFirst.Month);
            }
        }

        public DateTime AbrMonatLast
        {
            get
            {
                // The last payroll month is the same as AbrMonat, the first day of the month given
                // by AbrMonat_Year and AbrMonat_Month.
                return this.AbrMonat;
            }
        }
        /// <summary>
        /// These parts go through AbrMonat. If AbrMonat_Month is outside 1 to 12, reading them
        /// throws just as reading AbrMonat does.
        /// </summary>
        public int AbrMonatLast_Year
        {
            get
            {
                return Convert.ToInt32(AbrMonatLast.Year);
            }
        }

        public int AbrMonatLast_Month
        {
            get
            {
                return Convert.ToInt32(AbrMonatLast.Month);
            }
        }
        /// <summary>
        /// AbrGruppe stays 0 when the column is missing or its value is not an integer.
        /// </summary>
        public int AbrGruppe { get; private set; }

        public DateTime AbrMonat
        {
            get
            {
                // This throws if AbrMonat_Month is outside 1 to 12 or the year is outside 1 to
                // 9999.
                return new DateTime(this.AbrMonat_Year, this.AbrMonat_Month, 1);
            }
        }
        /// <summary>
        /// Together with the month default, this gives 1.12.1899 for a row without payroll month
        /// columns.
        /// </summary>
        public int AbrMonat_Year { get; private set; } = 1899;
        /// <summary>
        /// The default month 12, together with year 1899, keeps AbrMonat a valid date when the file
        /// has no payroll month columns.
        /// </summary>
        public int AbrMonat_Month { get; private set; } = 12;
        public string AbrPrgVersion { get; private set; } = string.Empty;
        public string AbrStatus { get; private set; } = string.Empty;
        public string AbrStatusSimuliert { get; private set; } = string.Empty;
        public string AbrStatusTxt { get; private set; } = string.Empty;
        public string AbrTyp { get; private set; } = string.Empty;
        public string AbrUser { get; private set; } = string.Empty;
        /// <summary>
        /// The default timestamp is midnight of 30.12.1899, the same day the other date fields use
        /// for "no date".
        /// </summary>
        public DateTime AbrZeitpunkt { get; private set; } = new DateTime(1899, 12, 30, 0, 0, 0);
        /// <summary>
        /// With the default timestamp, these parts give 1899, 12 and 30.
        /// </summary>
        public int AbrZeitpunkt_Year
        {
            get
            {
                return Convert.ToInt32(AbrZeitpunkt.Year);
            }
        }

        public int AbrZeitpunkt_Month
        {
            get
            {
                return Convert.ToInt32(AbrZeitpunkt.Month);
            }
        }

        public int AbrZeitpunkt_Day
        {
            get
            {
                return Convert.ToInt32(AbrZeitpunkt.Day);
            }
        }

        public int AbschlagZahlung { get; private set; }
        public int AbschlagZuVerr { get; private set; }
        public int Abteilung { get; private set; }
        public string AbteilungBez { get; private set; } = string.Empty;
        public string AbwBetriebsstaette { get; private set; } = string.Empty;
        public string AbwBetriebsstaetteBez { get; private set; } = string.Empty;
        public string SchwerbehinderterMensch { get; private set; } = string.Empty;
        public string Mehrfachbesch { get; private set; } = string.Empty;
        public string BeschaeftArt { get; private set; } = string.Empty;
        public string VergModell { get; private set; } = string.Empty;
        public string BefreiungRV2013 { get; private set; } = string.Empty;
        public double AnzKiFreibetr { get; private set; }
        public int MitarbeiterTyp { get; private set; }
        public int DLS_Pers_Version { get; private set; }
        public long DLS_Pers_Nr { get; private set; }

        public double Lohnsatz1 { get; private set; }
        public double Lohnsatz2 { get; private set; }
        public double Lohnsatz3 { get; private set; }
        public double Lohnsatz4 { get; private set; }
        public double Lohnsatz5 { get; private set; }
        public string StatusKZAnmeld { get; private set; } = string.Empty;
        public string ImmatrikuliertVon { get; private set; } = string.Empty;
        public string ImmatrikuliertBis { get; private set; } = string.Empty;
        public string AufenthaltVon { get; private set; } = string.Empty;
        public string AufenthaltBis { get; private set; } = string.Empty;
        public string ArbErlaubnVon { get; private set; } = string.Empty;
        public string ArbErlaubnBis { get; private set; } = string.Empty;

        public string PortalStatus { get; private set; } = string.Empty;
        public string PortalLohnTyp { get; private set; } = string.Empty;
        public string PortalBeantragt { get; private set; } = string.Empty;
        public string PortalDeaktiviert { get; private set; } = string.Empty;
        public string PortalLogin { get; private set; } = string.Empty;
        public string PortalAusschluss { get; private set; } = string.Empty;
        public string Stammktr { get; private set; } = string.Empty;
        public string Personengruppe { get; private set; } = string.Empty;
        public string RVVersnr { get; private set; } = string.Empty;
        public string TaetigkSchlNeu {get;private set;} = string.Empty;
        public string TaetigkSchlNeuBezeichnung { get; private set; } = string.Empty;
        public string Status { get; private set; } = string.Empty;
        public string KVSchl { get; private set; } = string.Empty;
        public string RVSchl { get; private set; } = string.Empty;
        public string AVSchl { get; private set; } = string.Empty;
        public string PVSchl  { get; private set; } = string.Empty;
        public string KVKasse { get; private set; } = string.Empty;
        public string KVKasseBez { get; private set; } = string.Empty;
        public string KVKasseBetrNr { get; private set; } = string.Empty;
        public string RVKasse { get; private set; } = string.Empty;
        public string RVKasseBetrNr { get; private set; } = string.Empty;
        public string RVKasseBez { get; private set; } = string.Empty;
        public string ULKasse { get; private set; } = string.Empty;
        public string ULKasseBetrNr { get; private set; } = string.Empty;
        public string ULKasseBez { get; private set; } = string.Empty;
        public string GFKasse { get; private set; } = string.Empty;
        public string GFKasseBez { get; private set; } = string.Empty;
        public string PKVersichert { get; private set; } = string.Empty;
        public string InLandwirtschaftlKasse { get; private set; } = string.Empty;
        public string Steuerklasse { get; private set; } = string.Empty;
        public string STIDNR { get; private set; } = string.Empty;
        public string DlsId { get; private set; } = string.Empty;

        // ID source values

        public string OrgId { get; private set; }
        /// <summary>
        /// The ID source values have no initializer. They stay null, and Exportdatum stays
        /// DateTime.MinValue, until the loader accepts the record and fills them from the factors.
        /// </summary>
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string PersId { get; private set; }
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Nr_Name is a display label made of personnel number, surname and first name. It is set
        /// only for records that are kept.
        /// </summary>
        public string Nr_Name { get; private set; }
        public int PBI_Betriebzugeh { get; private set; }

        /// <summary>
        /// Keys already loaded by this instance. The dictionary is never cleared, so a second call
        /// on the same object skips every DlsId seen in the first call.
        /// </summary>
        private Dictionary<string, int> DictPersonal = new Dictionary<string, int>();
        /// <summary>
        /// Maps each header column name to its position. It is rebuilt from the first row of each
        /// file that is read.
        /// </summary>
        private Dictionary<string, int> Dict { get; set; }
        /// <summary>
        /// Reads every datacubepersonalstamm.txt under the DALTETEC data folder, builds one record
        /// per valid row, and bulk-loads each file's records into the StammPersonal table as soon
        /// as that file is parsed.
        /// </summary>
        public List<IDataDALTETEC> Get_Personalstamm(FactoryDALTETEC factoryDALTETEC, Faktoren faktoren)
        {
            // This list collects the records of the current file only. It is uploaded and replaced
            // after each file, and its contents at the end are what the method returns.
            List<IDataDALTETEC> dlsDatas = new List<IDataDALTETEC>();

            // i1 serves twice. It is first the loop index for the year list, and it is later reset
            // and used as the header flag for each file.
            int i1 = 0;

            // Dict is set here so that it is never null, even when no file is found. Each file
            // then gets its own fresh map.
            Dict = new Dictionary<string, int>();

            // The connection settings are stored Base64-encoded in the factors and are decoded
            // once here for every upload in this call.
            string sqlserver = Profile.Base64Decode(faktoren.SqlServer);
            string dbo = Profile.Base64Decode(faktoren.SqlDbo);
            string user = Profile.Base64Decode(faktoren.SqlUser);
            string password = Profile.Base64Decode(faktoren.SqlPassword);

            // Lohnjahr
            List<int> iYears = new List<int>();
            // Builds the youngest payroll year plus Lohn_AnzahlVorjahre earlier years. For
            // example, 2023 with 2 earlier years gives 2023, 2022 and 2021.
            for (i1 = 0; i1 <= faktoren.Lohn_AnzahlVorjahre; i1++)
            {
                // With Lohn_AnzahlVorjahre set to 0, the list holds only the youngest year. With a
                // negative value the loop body never runs and the list stays empty.
                iYears.Add(faktoren.Lohn_JuengstesJahr - i1);
            }


            // Firstlines
            i1 = 0;

            // The list of files is filled only when the data folder exists. Otherwise nothing is
            // read and the method returns an empty list.
            List<string> listDatafiles = new List<string>();

            try
            {
                // This single variable receives the column position from every TryGetValue lookup
                // below. Its value is read only right after a lookup succeeds.
                int feldindex = 0;

                // Every copy in the data folder and in all its subfolders is picked up.
                if (Directory.Exists(faktoren.Path_DaltetecLohn_Data) == true)
                {
                    // ToList reads the whole folder tree before the first file is parsed. A file
                    // that appears while the loop runs is therefore not picked up in this call.
                    listDatafiles = Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubepersonalstamm.txt", SearchOption.AllDirectories).ToList();

                    // With no matching file, nothing is uploaded and the method returns the empty
                    // list.
                    if (listDatafiles.Count > 0)
                    {
                        // Files are handled one after another. Each file is fully parsed and then
                        // uploaded before the next file is opened, so the records of only one file
                        // are held in memory at a time.
                        foreach (var filename in listDatafiles)
                        {
                            // Each file carries its own header row.
                            i1 = 0;
                            // Resetting the map lets files whose header columns are in a different
                            // order still be read. Each row is resolved against its own file's
                            // header.
                            Dict = new Dictionary<string, int>();

                            // This handler covers reading and parsing only. The upload below sits
                            // outside it, so an upload failure goes to the outer handler instead.
                            try
                            {
                                // Rows are split on semicolons and read as Windows-1252. Each
                                // value may still carry double quotes, which every field
                                // assignment strips.
                                foreach (var vars in Faktoren.PrepareData(filename, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252)))
                                {
                                    // A fresh record is created for every row, including the
                                    // header row, and is kept only if it passes the checks below.
                                    PersonalStamm dlsdata = new PersonalStamm();

                                    // The first row of each file is taken as the header. The
                                    // record created for it is never added to the output.
                                    if (i1 == 0)
                                    {
                                        // feldCount counts every header field, duplicates
                                        // included, so each stored position matches the field
                                        // index in the data rows. For example, a header
                                        // "Mandant;PersNummer;Name" maps Mandant to 0, PersNummer
                                        // to 1 and Name to 2.
                                        int feldCount = 0;
                                        // Header names are stored exactly as read. Quotes are not
                                        // removed from them, and the lookups below are
                                        // case-sensitive, so a header field written as "mandant",
                                        // or with quotes around it, does not match the names the
                                        // code looks for.
                                        foreach (string spalte in vars)
                                        {
                                            // If a column name appears more than once, the first
                                            // position wins.
                                            if (!Dict.ContainsKey(spalte))
                                            {
                                                Dict.Add(spalte, feldCount);
                                            }
                                            feldCount++;
                                        }

                                        // After the flag is raised, every later row of this file
                                        // is treated as data.
                                        i1++;
                                    }
                                    else
                                    {
                                        // Rows whose Mandant or PersNummer is missing or not an
                                        // integer are dropped without notice.
                                        if (Dict.TryGetValue("Mandant", out feldindex) == true && int.TryParse(vars[feldindex].Replace("\"", string.Empty), out int iMandant) == true)
                                        {
                                            // Mandant is set before the personnel number is
                                            // checked. If PersNummer then fails, the whole record
                                            // is still dropped. A data row with fewer fields than
                                            // the header makes vars[feldindex] throw at the first
                                            // lookup whose position lies past its last field. The
                                            // per-file handler catches that and stops reading the
                                            // rest of this file.
                                            dlsdata.Mandant = iMandant;

                                            // Both Mandant and PersNummer must parse for a row to
                                            // continue. All other fields are optional and fall
                                            // back to their defaults.
                                            if (Dict.TryGetValue("PersNummer", out feldindex) == true && long.TryParse(vars[feldindex].Replace("\"", string.Empty), out long iPersNr) == true)
                                            {
                                                dlsdata.PersNummer = iPersNr;

                                                // Stammdaten
                                                if (Dict.TryGetValue("Name", out feldindex) == true)
                                                {
                                                    // A missing Name column leaves an empty string.
                                                    // Nr_Name then reads, for example, "42 - , ".
                                                    dlsdata.Name = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Vorname", out feldindex) == true)
                                                {
                                                    dlsdata.Vorname = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("StammKst", out feldindex) == true)
                                                {
                                                    dlsdata.StammKst = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Geschlecht", out feldindex) == true)
                                                {
                                                    dlsdata.Geschlecht = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                // Any date in year 1753 or earlier is replaced with
                                                // 30.12.1899. This keeps values inside the range the
                                                // SQL datetime type accepts, since its earliest year
                                                // is 1753. A date that cannot be parsed leaves the
                                                // default in place.
                                                if (Dict.TryGetValue("Eintritt", out feldindex) == true && DateTime.TryParse(vars[feldindex].Replace("\"", string.Empty), System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime dtEintritt) == true)
                                                {
                                                    // Dates are read in German day-first order. For
                                                    // example, "31.12.2022" is 31 December 2022 at
                                                    // midnight, while a value such as "01.01.1700" is
                                                    // replaced with 30.12.1899.
                                                    dlsdata.Eintritt = dtEintritt;

                                                    if (dlsdata.Eintritt.Year <= 1753)
                                                    {
                                                        dlsdata.Eintritt = new DateTime(1899, 12, 30);
                                                    }
                                                }

                                                // Austritt follows the same rules. An empty or
                                                // unparsable exit date keeps 30.12.1899, so a person
                                                // still employed and a row with a malformed date
                                                // look the same.
                                                if (Dict.TryGetValue("Austritt", out feldindex) == true && DateTime.TryParse(vars[feldindex].Replace("\"", string.Empty), System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime dtAustritt) == true)
                                                {
                                                    dlsdata.Austritt = dtAustritt;
                                                    if (dlsdata.Austritt.Year <= 1753)
                                                    {
                                                        dlsdata.Austritt = new DateTime(1899, 12, 30);
                                                    }
                                                }

                                                // A birth date with no time part parses to midnight.
                                                // The day parts therefore come straight from the
                                                // text, for example "05.07.1980" gives 1980, 7 and
                                                // 5.
                                                if (Dict.TryGetValue("GebDatum", out feldindex) == true && DateTime.TryParse(vars[feldindex].Replace("\"", string.Empty), System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime dtGebdat) == true)
                                                {
                                                    dlsdata.GebDatum = dtGebdat;
                                                    if (dlsdata.GebDatum.Year <= 1753)
                                                    {
                                                        dlsdata.GebDatum = new DateTime(1899, 12, 30);
                                                    }
                                                }

                                                if (Dict.TryGetValue("Strasse", out feldindex) == true)
                                                {
                                                    dlsdata.Strasse = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("PLZ", out feldindex) == true)
                                                {
                                                    dlsdata.PLZ = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Ort", out feldindex) == true)
                                                {
                                                    dlsdata.Ort = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Nation", out feldindex) == true)
                                                {
                                                    dlsdata.Nation = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Staatsangeh", out feldindex) == true)
                                                {
                                                    dlsdata.Staatsangeh = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Telefon", out feldindex) == true)
                                                {
                                                    dlsdata.Telefon = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Email", out feldindex) == true)
                                                {
                                                    dlsdata.Email = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Mobil", out feldindex) == true)
                                                {
                                                    dlsdata.Mobil = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Familienstand", out feldindex) == true)
                                                {
                                                    dlsdata.Familienstand = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Konfession", out feldindex) == true)
                                                {
                                                    dlsdata.Konfession = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("KonfessionEG", out feldindex) == true)
                                                {
                                                    dlsdata.KonfessionEG = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Kirchensteuerpflicht", out feldindex) == true)
                                                {
                                                    // Without the cut, a longer value would reach the
                                                    // upload unchanged. The check uses >= 10, so a value
                                                    // of exactly 10 characters is also passed through
                                                    // Truncate.
                                                    dlsdata.Kirchensteuerpflicht = vars[feldindex].Replace("\"", string.Empty);

                                                    // Values of 10 characters or more are cut to 10 so
                                                    // they fit the target column. The same limit applies
                                                    // to PortalDeaktiviert and StatusKZAnmeld.
                                                    if (dlsdata.Kirchensteuerpflicht.Length >= 10)
                                                    {
                                                        dlsdata.Kirchensteuerpflicht = Statics.Truncate(dlsdata.Kirchensteuerpflicht, 10);
                                                    }
                                                }

                                                if (Dict.TryGetValue("PortalStatus", out feldindex) == true)
                                                {
                                                    dlsdata.PortalStatus = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("PortalBeantragt", out feldindex) == true)
                                                {
                                                    dlsdata.PortalBeantragt = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("PortalDeaktiviert", out feldindex) == true)
                                                {
                                                    dlsdata.PortalDeaktiviert = vars[feldindex].Replace("\"", string.Empty);

                                                    if (dlsdata.PortalDeaktiviert.Length >= 10)
                                                    {
                                                        dlsdata.PortalDeaktiviert = Statics.Truncate(dlsdata.PortalDeaktiviert, 10);
                                                    }
                                                }

                                                if (Dict.TryGetValue("PortalLogin", out feldindex) == true)
                                                {
                                                    dlsdata.PortalLogin = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Stammktr", out feldindex) == true)
                                                {
                                                    dlsdata.Stammktr = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Personengruppe", out feldindex) == true)
                                                {
                                                    dlsdata.Personengruppe = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("RVVersnr", out feldindex) == true)
                                                {
                                                    dlsdata.RVVersnr = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("TaetigkSchlNeuBezeichnung", out feldindex) == true)
                                                {
                                                    dlsdata.TaetigkSchlNeuBezeichnung = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Status", out feldindex) == true)
                                                {
                                                    dlsdata.Status = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("KVSchl", out feldindex) == true)
                                                {
                                                    // The insurance keys are cut with Substring rather
                                                    // than Truncate. A value of two characters or fewer,
                                                    // including an empty one, is left unchanged.
                                                    dlsdata.KVSchl = vars[feldindex].Replace("\"", string.Empty);

                                                    // Only the first two characters of the insurance key
                                                    // are kept. For example, "0110" becomes "01". The
                                                    // same applies to RVSchl, AVSchl and PVSchl.
                                                    if (dlsdata.KVSchl.Length > 2)
                                                    {
                                                        dlsdata.KVSchl = dlsdata.KVSchl.Substring(0, 2);
                                                    }
                                                }

                                                if (Dict.TryGetValue("RVSchl", out feldindex) == true)
                                                {
                                                    dlsdata.RVSchl = vars[feldindex].Replace("\"", string.Empty);

                                                    if (dlsdata.RVSchl.Length > 2)
                                                    {
                                                        dlsdata.RVSchl = dlsdata.RVSchl.Substring(0, 2);
                                                    }
                                                }

                                                if (Dict.TryGetValue("AVSchl", out feldindex) == true)
                                                {
                                                    dlsdata.AVSchl = vars[feldindex].Replace("\"", string.Empty);

                                                    if (dlsdata.AVSchl.Length > 2)
                                                    {
                                                        dlsdata.AVSchl = dlsdata.AVSchl.Substring(0, 2);
                                                    }
                                                }

                                                if (Dict.TryGetValue("PVSchl", out feldindex) == true)
                                                {
                                                    dlsdata.PVSchl = vars[feldindex].Replace("\"", string.Empty);

                                                    if (dlsdata.PVSchl.Length > 2)
                                                    {
                                                        dlsdata.PVSchl = dlsdata.PVSchl.Substring(0, 2);
                                                    }
                                                }

                                                if (Dict.TryGetValue("KVKasse", out feldindex) == true)
                                                {
                                                    dlsdata.KVKasse = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("KVKasseBez", out feldindex) == true)
                                                {
                                                    dlsdata.KVKasseBez = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("KVKasseBetrNr", out feldindex) == true)
                                                {
                                                    dlsdata.KVKasseBetrNr = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ULKasse", out feldindex) == true)
                                                {
                                                    dlsdata.ULKasse = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ULKasseBetrNr", out feldindex) == true)
                                                {
                                                    dlsdata.ULKasseBetrNr = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ULKasseBez", out feldindex) == true)
                                                {
                                                    dlsdata.ULKasseBez = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("PKVersichert", out feldindex) == true)
                                                {
                                                    // A value of exactly 2 characters is also passed to
                                                    // Truncate because the check uses >= 2.
                                                    dlsdata.PKVersichert = vars[feldindex].Replace("\"", string.Empty);
                                                    // Values are cut to a maximum of 2 characters.
                                                    if (dlsdata.PKVersichert.Length >= 2)
                                                    {
                                                        dlsdata.PKVersichert = Statics.Truncate(dlsdata.PKVersichert, 2);
                                                    }
                                                }

                                                if (Dict.TryGetValue("Steuerklasse", out feldindex) == true)
                                                {
                                                    dlsdata.Steuerklasse = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("STIDNR", out feldindex) == true)
                                                {
                                                    dlsdata.STIDNR = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                // A non-numeric AbrGruppe value is ignored rather
                                                // than rejecting the row.
                                                if (Dict.TryGetValue("AbrGruppe", out feldindex) == true && int.TryParse(vars[feldindex].Replace("\"", string.Empty), out int iAbrGruppe) == true)
                                                {
                                                    dlsdata.AbrGruppe = iAbrGruppe;
                                                }

                                                // If either part is missing or not numeric, the
                                                // default 1899 or 12 stays. AbrMonat then builds its
                                                // date from whatever pair ends up set, so a month
                                                // outside 1 to 12 throws when AbrMonat is read.
                                                if (Dict.TryGetValue("AbrMonat_Year", out feldindex) == true && int.TryParse(vars[feldindex].Replace("\"", string.Empty), out int iAbrMonat_Year) == true)
                                                {
                                                    // The year and month are taken independently. For
                                                    // example, year "2023" with month "13" leaves the
                                                    // pair 2023 and 13, which is only noticed when
                                                    // AbrMonat or AbrMonatLast is read. Year "2023" with
                                                    // no month column gives 1.12.2023.
                                                    dlsdata.AbrMonat_Year = iAbrMonat_Year;
                                                }

                                                if (Dict.TryGetValue("AbrMonat_Month", out feldindex) == true && int.TryParse(vars[feldindex].Replace("\"", string.Empty), out int iAbrMonat_Month) == true)
                                                {
                                                    dlsdata.AbrMonat_Month = iAbrMonat_Month;
                                                }

                                                if (Dict.TryGetValue("AbrStatus", out feldindex) == true)
                                                {
                                                    dlsdata.AbrStatus = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("AbwBetriebsstaette", out feldindex) == true)
                                                {
                                                    dlsdata.AbwBetriebsstaette = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("SchwerbehinderterMensch", out feldindex) == true)
                                                {
                                                    dlsdata.SchwerbehinderterMensch = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("Mehrfachbesch", out feldindex) == true)
                                                {
                                                    dlsdata.Mehrfachbesch = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("BeschaeftArt", out feldindex) == true)
                                                {
                                                    dlsdata.BeschaeftArt = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("VergModell", out feldindex) == true)
                                                {
                                                    dlsdata.VergModell = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("StatusKZAnmeld", out feldindex) == true)
                                                {
                                                    dlsdata.StatusKZAnmeld = vars[feldindex].Replace("\"", string.Empty);

                                                    if (dlsdata.StatusKZAnmeld.Length >= 10)
                                                    {
                                                        dlsdata.StatusKZAnmeld = Statics.Truncate(dlsdata.StatusKZAnmeld, 10);
                                                    }
                                                }

                                                if (Dict.TryGetValue("ImmatrikuliertVon", out feldindex) == true)
                                                {
                                                    dlsdata.ImmatrikuliertVon = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ImmatrikuliertBis", out feldindex) == true)
                                                {
                                                    dlsdata.ImmatrikuliertBis = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("AufenthaltVon", out feldindex) == true)
                                                {
                                                    dlsdata.AufenthaltVon = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("AufenthaltBis", out feldindex) == true)
                                                {
                                                    dlsdata.AufenthaltBis = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ArbErlaubnVon", out feldindex) == true)
                                                {
                                                    dlsdata.ArbErlaubnVon = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                if (Dict.TryGetValue("ArbErlaubnBis", out feldindex) == true)
                                                {
                                                    dlsdata.ArbErlaubnBis = vars[feldindex].Replace("\"", string.Empty);
                                                }

                                                // PersId combines the organisation name, Mandant and
                                                // PersNummer. For example, "Org_1_42" is
                                                // organisation Org, Mandant 1, personnel number 42.
                                                dlsdata.PersId = String.Format("{0}_{1}_{2}", faktoren.OrgIdName, dlsdata.Mandant, dlsdata.PersNummer);
                                                // DLS_Pers_Version is not assigned in this method,
                                                // so the suffix stays 0. The result is, for example,
                                                // "Org_1_42_0".
                                                dlsdata.DlsId = String.Format("{0}_{1}", dlsdata.PersId, dlsdata.DLS_Pers_Version);

                                                // The first row for a given DlsId wins. Later rows
                                                // with the same key, from this file or from any
                                                // later file, are discarded.
                                                if (DictPersonal.ContainsKey(dlsdata.DlsId) == false)
                                                {
                                                    // Only the key matters here. The stored 0 is never
                                                    // read, so the dictionary works as a set of DlsIds
                                                    // seen by this instance.
                                                    DictPersonal.Add(dlsdata.DlsId, 0);

                                                    // The organisation and Mandant values come from the
                                                    // factors, so every record from one call carries the
                                                    // same OrgId, OrgIdName and MandantId, whatever
                                                    // files they came from.
                                                    dlsdata.OrgId = faktoren.OrgId;
                                                    dlsdata.OrgIdName = faktoren.OrgIdName;
                                                    // MandantId is built from the configured
                                                    // MandantNummer, not from the Mandant value parsed
                                                    // from the row.
                                                    dlsdata.MandantId = String.Format("{0}_{1}", faktoren.OrgIdName, faktoren.MandantNummer);
                                                    // The export timestamp is taken per record, so
                                                    // records from one run can differ by a few
                                                    // milliseconds.
                                                    dlsdata.Exportdatum = DateTime.Now;
                                                    // For example, PersNummer 42 with Name "A" and
                                                    // Vorname "B" gives "42 - A, B".
                                                    dlsdata.Nr_Name = String.Format("{0} - {1}, {2}", dlsdata.PersNummer, dlsdata.Name, dlsdata.Vorname);

                                                    // Only rows with a new DlsId are added. A file made
                                                    // up entirely of keys already seen adds nothing, and
                                                    // then no upload runs for it.
                                                    dlsDatas.Add(dlsdata);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure stops reading the current file only. Rows parsed
                                // before the failure are still uploaded below, and the next file
                                // is then processed.
                                MessageBox.Show(ex.Message, "PersonalStamm");
                            }

                            // data uploadin'
                            if (dlsDatas != null && dlsDatas.Count > 0)
                            {
                                // A new bulk-insert object is built for each file's upload. All of
                                // them reuse the connection settings decoded once at the start of
                                // the call.
                                BulkinsertDALTETEC bulkCopy = new BulkinsertDALTETEC
                                {
                                    Dbo = dbo,
                                    User = user,
                                    Password = password,
                                    Server = sqlserver
                                };
                                // All records of the current file go into StammPersonal in one
                                // call. If this call throws, the outer handler logs the error and
                                // returns the list still holding this file's records. The files
                                // after it are not read.
                                bulkCopy.BulkInsert_To_SqlDatabase(dlsDatas, "StammPersonal");

                                // After a successful upload the batch is emptied and dropped.
                                // Memory use then does not grow with the number of files.
                                dlsDatas.TrimExcess();
                                dlsDatas.Clear();
                                dlsDatas = null;
                                // The list is replaced after every upload, so records that were
                                // already written are never sent twice.
                                dlsDatas = new List<IDataDALTETEC>();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure outside the per-file handling, such as during enumeration or upload,
                // is logged and ends the whole run. The remaining files are not processed.
                ErrorLogger.Log("StammPersonal", ex);
                // When the failure happened during an upload, the returned list holds the records
                // of the file that was being uploaded. When it happened during enumeration, the
                // list is empty.
                return dlsDatas;
            }

            // Files are uploaded as they finish, so the returned list holds only records that were
            // not uploaded. It is usually empty.
            return dlsDatas;
        }
    }
}
