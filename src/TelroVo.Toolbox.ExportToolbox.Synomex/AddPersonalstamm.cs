/*
 * Reads every employee of one client (Mandant) from the payroll connection and turns each into an
 * AddPersonalstamm record with one flat text field per column. GetPersonalStamm drives the work.
 * It builds the output file name from the options in faktoren, attaches the payroll object to the
 * client and walks its employee list. In direct-output mode each record is appended to the
 * delimited file as soon as it is read, and the file's header line is written only if the file
 * does not exist yet. Otherwise the records build up in a list that is returned. AusgabeHeader and
 * AusgabeAddison each build one text line in the same column order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Addison.Connect.ABasic;
using Addison.Connect.ALohn;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One employee row. The setters are private, so only code in this class, namely
    /// GetPersonalStamm, fills the values.
    /// </summary>
    public class AddPersonalstamm : IDataItem
    {
        public int Mandant { get; private set; }
        public long PersNummer { get; private set; }
        public string Name { get; private set; } = string.Empty;
        public string Vorname { get; private set; } = string.Empty;
        public string Geschlecht { get; private set; } = string.Empty;
        public string GebDatum { get; private set; } = string.Empty;
        public string Strasse { get; private set; } = string.Empty;
        public string PLZ { get; private set; } = string.Empty;
        public string Ort { get; private set; } = string.Empty;
        public string Nation { get; private set; } = string.Empty;
        public string StammKst { get; private set; } = string.Empty;
        public string Staatsangeh { get; private set; } = string.Empty;
        /// <summary>
        /// Phone, mobile, fax and e-mail keep this empty default when the source field is null,
        /// because they are only assigned when a value is present.
        /// </summary>
        public string TelefonNummer { get; private set; } = string.Empty;
        public string MobiltelefonNummer { get; private set; } = string.Empty;
        public string FaxNummer { get; private set; } = string.Empty;
        public string EmailAdresse { get; private set; } = string.Empty;
        public string Eintritt { get; private set; } = string.Empty;
        public string Austritt { get; private set; } = string.Empty;

        /// <summary>
        /// Returns the records read. In direct mode the list is cleared after each write, so the
        /// caller gets an empty list and the records exist only in the file.
        /// </summary>
        public List<IDataItem> GetPersonalStamm(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> dataItemListTemplate = new List<IDataItem>();

            AddProject addProject;
            IAddMandant iAddMandant;
            Personal objectPersonalTemplate = new Personal();
            IPersonalVersion objectPersonalVersionTemplate = new IPersonalVersion();
            Addison.Connect.ALohn.Lohn objectLohn = new Addison.Connect.ALohn.Lohn();

            // The current time in the current culture's format, with colons, spaces and slashes turned
            // into dashes so it can be used in a file name.
            string strNowDateTime = Faktoren.Zeitstempel;
            string strCsvOrTxt = ".csv";
            // The text option switches only the extension. The column delimiter comes from
            // faktoren in both cases.
            if (faktoren.OptExportTxt) { strCsvOrTxt = ".txt"; }

            string strOutputFileName = string.Empty;

            // For client 123 with a timestamp and text output, this gives
            // "123_Direkt_Stamm_Personal_<stamp>.txt". Without a timestamp every run uses the same
            // name, so data is appended to the existing file.
            if (faktoren.OptTimestampYes)
                strOutputFileName = faktoren.MandantNummer + "_Direkt" + "_Stamm_Personal" + "_" + strNowDateTime + strCsvOrTxt;
            else
                strOutputFileName = faktoren.MandantNummer + "_Direkt" + "_Stamm_Personal" + strCsvOrTxt;

            iAddMandant = addBOManager[faktoren.MandantNummer];
            addProject = iAddMandant.GetLohnProject;
            objectLohn = new Addison.Connect.ALohn.Lohn();

            try
            {
                objectLohn.AttachMandantenNr(faktoren.MandantNummer);

                if (objectLohn != null)
                {
                    foreach (IPersonal iPersonal in objectLohn.Personal)
                    {
                        #region Read Data
                        objectPersonalTemplate = new Personal();
                        objectPersonalVersionTemplate = new IPersonalVersion();

                        // A fresh instance for each employee, so list entries never share field
                        // values.
                        AddPersonalstamm dataItemTemplate = new AddPersonalstamm();

                        IPersonal iPersonalTemplate = iPersonal;
                        DateTime dateTimeForPersVersion = default(DateTime);

                        // Selects the employee's version by indexing with a default DateTime and
                        // index 0. All the fields below are read from this version.
                        objectPersonalVersionTemplate = iPersonalTemplate[dateTimeForPersVersion, 0];

                        dataItemTemplate.Mandant = faktoren.MandantNummer;
                        dataItemTemplate.PersNummer = iPersonal.Nummer;

                        // For "Smith, John" this gives Name "Smith" and Vorname "John", with the
                        // leading space trimmed. Without a comma the whole text goes to Name and
                        // Vorname stays empty. Text after a second comma is dropped.
                        string[] nLastFirstname = iPersonal.Name.Split(',');
                        dataItemTemplate.Name = nLastFirstname[0];
                        dataItemTemplate.Vorname = nLastFirstname.Length > 1 ? nLastFirstname[1].TrimStart() : string.Empty;

                        dataItemTemplate.Geschlecht = Convert.ToString(objectPersonalVersionTemplate["Geschlecht"]);
                        // Maps the stored codes 1 and 2 to the letters m and w. Any other value
                        // passes through unchanged.
                        dataItemTemplate.Geschlecht = dataItemTemplate.Geschlecht.Replace("1", "m").Replace("2", "w");

                        try
                        {
                            // The birth date is stored as an OLE Automation date number. It is
                            // formatted with the current culture, time part included. If the read
                            // or the conversion throws, the column is left empty instead of
                            // stopping the export.
                            dataItemTemplate.GebDatum = Convert.ToString(DateTime.FromOADate(objectPersonalVersionTemplate["GebDatum"]));
                        }
                        catch (Exception ex)
                        {
                            dataItemTemplate.GebDatum = string.Empty;
                        }

                        dataItemTemplate.Strasse = Convert.ToString(objectPersonalVersionTemplate["Strasse"]);
                        dataItemTemplate.PLZ = Convert.ToString(objectPersonalVersionTemplate["PLZ"]);
                        dataItemTemplate.Ort = Convert.ToString(objectPersonalVersionTemplate["Ort"]);
                        dataItemTemplate.Nation = Convert.ToString(objectPersonalVersionTemplate["Nation"]);

                        if (objectPersonalVersionTemplate["TelefonNummer"] != null)                        
                            dataItemTemplate.TelefonNummer = Convert.ToString(objectPersonalVersionTemplate["TelefonNummer"]);
                        
                        if (objectPersonalVersionTemplate["MobiltelefonNummer"] != null)                        
                            dataItemTemplate.MobiltelefonNummer = Convert.ToString(objectPersonalVersionTemplate["MobiltelefonNummer"]);

                        if (objectPersonalVersionTemplate["FaxNummer"] != null)                        
                            dataItemTemplate.FaxNummer = Convert.ToString(objectPersonalVersionTemplate["FaxNummer"]);

                        if (objectPersonalVersionTemplate["EmailAdresse"] != null)                        
                            dataItemTemplate.EmailAdresse = Convert.ToString(objectPersonalVersionTemplate["EmailAdresse"]);
                        
                        try
                        {
                            // Entry and exit dates use the same OLE date conversion, with empty
                            // text if it fails.
                            dataItemTemplate.Eintritt = Convert.ToString(DateTime.FromOADate(objectPersonalVersionTemplate["Eintritt"]));
                        }
                        catch (Exception ex)
                        {
                            dataItemTemplate.Eintritt = string.Empty;
                        }

                        try
                        {
                            dataItemTemplate.Austritt = Convert.ToString(DateTime.FromOADate(objectPersonalVersionTemplate["Austritt"]));
                        }
                        catch (Exception ex)
                        {
                            dataItemTemplate.Austritt = string.Empty;
                        }

                        dataItemTemplate.StammKst = Convert.ToString(objectPersonalVersionTemplate["Stammkst"]);
                        dataItemTemplate.Staatsangeh = Convert.ToString(objectPersonalVersionTemplate["Staatsangeh"]);
                        #endregion

                        // add item to list
                        dataItemListTemplate.Add(dataItemTemplate);

                        #region Output if Limit=0
                        // Direct mode: each record is written right after it is read instead of at
                        // the end.
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // Target folder is <PathExport>\<Mandant>\<JahrVon>-<JahrBis>, with
                            // both dates in the current culture's short date format. It is created
                            // on first use.
                            string strExportPathwMandant = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

                            if (!Directory.Exists(strExportPathwMandant))
                            {
                                Directory.CreateDirectory(strExportPathwMandant);
                            }

                            List<string> strOutput = new List<string>();

                            // Since the list is cleared after every write, it holds only the
                            // current record here. That record is used to produce the header.
                            AddPersonalstamm firstLine = (AddPersonalstamm)dataItemListTemplate.FirstOrDefault();

                            // The header goes only into a new file, so repeated runs into the same
                            // file add data lines without a second header.
                            if (!File.Exists(Path.Combine(strExportPathwMandant, strOutputFileName)))
                            {
                                strOutput.Add(firstLine.AusgabeHeader(faktoren).ToString());
                            }

                            // The counter goes up once per written data line. Over the whole loop
                            // it reaches the number of employees written.
                            foreach (IDataItem itemPersonalstamm in dataItemListTemplate)
                            {
                                strOutput.Add(itemPersonalstamm.AusgabeAddison(faktoren).ToString());

                                // set record Count//
                                faktoren.AnzahlPersonalstamm += 1;
                            }

                            // Appends the lines with the system's default encoding and creates the
                            // file if it is missing.
                            File.AppendAllLines(Path.Combine(strExportPathwMandant, strOutputFileName), strOutput.ToArray(), Encoding.Default);

                            // clear list after output//
                            dataItemListTemplate.Clear();

                            // clear string whitespacelist//
                            strOutput.Clear();
                        }
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                // Rethrows with the original stack trace. A failure while attaching to the client
                // or reading employees stops the whole export.
                throw;
            }

            #region Anzahl des Imports: bei immediate=0
            // Without direct output the count is taken from the full list once, instead of being
            // counted per line.
            if (faktoren.OptDirektAusgabeNein)
                faktoren.AnzahlPersonalstamm = dataItemListTemplate.Count;
            #endregion

            return dataItemListTemplate;
        }

        #region ExportName
        /// <summary>
        /// The same suffix that GetPersonalStamm puts into the output file name.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Personal";
        }

        #region AusgabeHeader
        /// <summary>
        /// Each column name is followed by the delimiter, so the line ends with a trailing
        /// delimiter. The order must match AusgabeAddison column by column.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder strReturn = new StringBuilder();

            strReturn.Append("Mandant" + faktoren.Delimiter);
            strReturn.Append("Exportdatum" + faktoren.Delimiter);
            strReturn.Append("PersNummer" + faktoren.Delimiter);
            strReturn.Append("Name" + faktoren.Delimiter);
            strReturn.Append("Vorname" + faktoren.Delimiter);
            strReturn.Append("Geschlecht" + faktoren.Delimiter);
            strReturn.Append("GebDatum" + faktoren.Delimiter);
            strReturn.Append("Strasse" + faktoren.Delimiter);
            strReturn.Append("PLZ" + faktoren.Delimiter);
            strReturn.Append("Ort" + faktoren.Delimiter);
            strReturn.Append("Nation" + faktoren.Delimiter);
            strReturn.Append("StammKst" + faktoren.Delimiter);
            strReturn.Append("Staatsangeh" + faktoren.Delimiter);
            strReturn.Append("TelefonNummer" + faktoren.Delimiter);
            strReturn.Append("MobiltelefonNummer" + faktoren.Delimiter);
            strReturn.Append("FaxNummer" + faktoren.Delimiter);
            strReturn.Append("EmailAdresse" + faktoren.Delimiter);

            return strReturn.ToString();
        }
        #endregion

        #region AusgabeAddison
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder strReturn = new StringBuilder();

            strReturn.Append($"{Mandant}{faktoren.Delimiter}");
            // Exportdatum is the time this line is formatted, in the current culture, not the time
            // the data was read. Lines in one file can therefore carry different times.
            strReturn.Append($"{DateTime.Now}{faktoren.Delimiter}");
            strReturn.Append($"{PersNummer}{faktoren.Delimiter}");

            // Text fields are appended as they are, without quoting or escaping. A value that
            // contains the delimiter would shift the columns after it.
            strReturn.Append(Name + faktoren.Delimiter);
            strReturn.Append(Vorname + faktoren.Delimiter);
            strReturn.Append(Geschlecht + faktoren.Delimiter);
            strReturn.Append(GebDatum + faktoren.Delimiter);
            strReturn.Append(Strasse + faktoren.Delimiter);
            strReturn.Append(PLZ + faktoren.Delimiter);
            strReturn.Append(Ort + faktoren.Delimiter);
            strReturn.Append(Nation + faktoren.Delimiter);
            strReturn.Append(StammKst + faktoren.Delimiter);
            strReturn.Append(Staatsangeh + faktoren.Delimiter);
            strReturn.Append(TelefonNummer + faktoren.Delimiter);
            strReturn.Append(MobiltelefonNummer + faktoren.Delimiter);
            strReturn.Append(FaxNummer + faktoren.Delimiter);
            strReturn.Append(EmailAdresse + faktoren.Delimiter);

            return strReturn.ToString();
        }
        #endregion

        #endregion
    }
}
