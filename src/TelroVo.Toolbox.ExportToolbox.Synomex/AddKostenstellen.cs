/*
 * Reads the cost centres of the client set in Faktoren through the Addison controlling API and
 * turns each one into an AddKostenstellen row for delimited export. GetKostenstellen opens the
 * client's cost-centre circle and copies each entry's fields into a new instance. It then either
 * collects the rows in the returned list or, with direct output on, appends each row at once to a
 * file below the export path and clears the list again. AusgabeHeader and AusgabeAddison write the
 * same thirteen columns in the same order, so header and rows stay aligned. Faktoren carries the
 * options, the paths and the running count AnzahlKost1.
 */
using Addison.Connect.AKost;
using System;
using System.IO;
using System.Linq;
using Addison.Connect.ABasic;
using System.Text;
using System.Collections.Generic;

#pragma warning disable IDE0070

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One cost-centre row; GetKostenstellen builds new instances and never touches the properties
    /// of the instance it runs on.
    /// </summary>
    public class AddKostenstellen : IDataItem
    {
        
        public int Mandant { get; private set; }

        public int Nummer { get; private set; }

        public string Bezeichnung { get; private set; }

        public string Kurzbezeichnung { get; private set; }

        /// <summary>
        /// Bereich is the only property with a public setter; the value 1 selects the Typ text
        /// "Bereich".
        /// </summary>
        public int Bereich { get; set; }

        public string Typ { get; private set; }

        public string Verantwortlich { get; private set; }

        public string Leitkostenstelle { get; private set; }

        /// <summary>
        /// Starts empty so the column prints nothing when GetKostenstellen blanks the start date.
        /// </summary>
        public string Startdatum { get; private set; }  = string.Empty;

        public int Abgerechnet { get; private set; }

        /// <summary>
        /// Stays empty unless the cost centre reports Abgerechnet as 1.
        /// </summary>
        public string AbgerechnetDatum { get; private set; } = string.Empty;

        public string Notiz { get; private set; } = string.Empty;
        public int Vortrag { get; private set; }

        /// <summary>
        /// Builds the rows for the client in faktoren.MandantNummer. Returns an empty list when the
        /// client or its cost-centre circle is not found, and also when direct output is on,
        /// because the list is cleared after every written row.
        /// </summary>
        public List<IDataItem> GetKostenstellen(Steuerung steuerung, AddBOManager addBOManager, Faktoren faktoren)
        {
            List<IDataItem> AddKostenMandant = new List<IDataItem>();
            
            IAddMandant clMandant;
            AddControllingProject clControlling;
            AddKostkreis clKostenTraeger;
            AddKostenstelle clKostenstelle = new AddKostenstelle();
            IAddKostenstellenVerwaltung clKostenstellenVerwaltung;            
            
            // Colons, spaces and slashes are replaced so the timestamp can go into a file name.
            // The text comes from the current culture.
            string strDatumZeit = Faktoren.Zeitstempel;
            // The extension is ".txt" when OptExportTxt is set, otherwise ".csv".
            string endung = ".csv";
            if (faktoren.OptExportTxt) endung = ".txt";
            
            string strDatei = string.Empty;
            // Example: client 100 without a timestamp gives "100_Direkt_Stamm_Kostenstellen.csv";
            // with a timestamp, the cleaned stamp goes between the suffix and the extension.
            if (faktoren.OptTimestampYes)
                strDatei = faktoren.MandantNummer.ToString() + "_Direkt_Stamm_Kostenstellen" + "_" + strDatumZeit + endung;
            else
                strDatei = faktoren.MandantNummer.ToString() + "_Direkt_Stamm_Kostenstellen" + endung;

            // A client number unknown to the business-object manager yields null and skips the
            // whole read.
            clMandant = addBOManager[faktoren.MandantNummer];
            if (clMandant != null)
            {
                clControlling = new AddControllingProject();
                // The project is bound to the same client number before its circles are read.
                clControlling.AttachMandantenNr(faktoren.MandantNummer);
                // Selects the cost-centre circle by its kstType value; a null result means no rows
                // are produced.
                clKostenTraeger = clControlling[(int)kstType.ekstKostenstelle];
                if (clKostenTraeger != null)
                {
                    clKostenstellenVerwaltung = clKostenTraeger.KostenstellenVerwaltung;
                    for (int i = 0; i < clKostenstellenVerwaltung.Count; i++)
                    {
                        AddKostenstellen itemKostenstellen = new AddKostenstellen();

                        itemKostenstellen.Mandant = faktoren.MandantNummer;
                        clKostenstelle = clKostenstellenVerwaltung[i];
                        itemKostenstellen.Nummer        = clKostenstelle.Nummer;
                        itemKostenstellen.Bezeichnung   = clKostenstelle.Bezeichnung;
                        itemKostenstellen.Kurzbezeichnung = clKostenstelle.KurzBezeichnung;
                        itemKostenstellen.Bereich       = clKostenstelle.Bereich;
                        // Example: Bereich 1 gives Typ "Bereich"; 0 or any other value gives
                        // "Kst".
                        if (itemKostenstellen.Bereich == 1)
                            itemKostenstellen.Typ = "Bereich";
                        else
                            itemKostenstellen.Typ = "Kst";
                        itemKostenstellen.Verantwortlich = clKostenstelle.Verantwortlicher;
                        // The lead cost centre is kept as text so it can be appended without
                        // further formatting.
                        itemKostenstellen.Leitkostenstelle = clKostenstelle.Leitkostenstelle.ToString();
                        itemKostenstellen.Startdatum    = clKostenstelle.Startdatum.ToShortDateString();
                        // The comparison is against dotted day.month.year text, so it only matches
                        // when the current culture formats short dates that way; a match leaves
                        // the start date empty.
                        if (itemKostenstellen.Startdatum == "30.12.1899")
                            itemKostenstellen.Startdatum = string.Empty;
                        // GetAbgerechnet returns the settled flag and, through the out parameter,
                        // the date settled up to; that date is only kept when the flag is 1.
                        itemKostenstellen.Abgerechnet = clKostenstelle.GetAbgerechnet(out DateTime gerechnetBis);
                        if (itemKostenstellen.Abgerechnet == 1 )
                            itemKostenstellen.AbgerechnetDatum = gerechnetBis.ToShortDateString();

                        itemKostenstellen.Notiz = clKostenstelle.Notiz;

                        itemKostenstellen.Vortrag = clKostenstelle.Vortrag;

                        AddKostenMandant.Add(itemKostenstellen);

                        // Direct output writes each row as soon as it is built instead of
                        // returning it, so the list holds at most one row at a time.
                        if (faktoren.OptDirektAusgabeJa)
                        {
                            // The target folder is PathExport, then the client number, then
                            // "JahrVon-JahrBis" in the culture's short date form; it is created
                            // when missing.
                            string strPfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                            if (!Directory.Exists(strPfad))
                                Directory.CreateDirectory(strPfad);

                            List<string> buffer = new List<string>();
                            IDataItem first = AddKostenMandant.FirstOrDefault();
                            // The header goes in only when the file does not exist yet, so
                            // repeated passes and runs with the same file name keep appending rows
                            // under one header.
                            if (!File.Exists(Path.Combine(strPfad, strDatei)))
                                buffer.Add(first.AusgabeHeader(faktoren).ToString());

                            foreach (IDataItem item in AddKostenMandant)
                            {
                                buffer.Add(item.AusgabeAddison(faktoren).ToString());
                            }

                            // AppendAllLines creates the file on first use and ends every entry
                            // with a line break, using the platform-dependent Encoding.Default.
                            File.AppendAllLines(Path.Combine(strPfad, strDatei), buffer.ToArray(), Encoding.Default);
                            // Clearing leaves one item per pass, so the next pass writes only its
                            // own row and takes the header from that fresh row.
                            AddKostenMandant.Clear();
                            buffer.Clear();
                            // In direct mode the counter grows by one per written row and is not
                            // reset here, so it accumulates across calls that share the same
                            // Faktoren.
                            faktoren.AnzahlKost1++;
                        }                        
                    }
                }
            }
            // Without direct output the counter is set to the number of collected rows; if neither
            // output flag is set, it keeps its old value.
            if (faktoren.OptDirektAusgabeNein)
                faktoren.AnzahlKost1 = AddKostenMandant.Count;

            return AddKostenMandant;
        }

        /// <summary>
        /// The export-kind suffix; the direct-output file name uses "_Direkt_Stamm_Kostenstellen"
        /// instead.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Kostenstellen";
        }

        /// <summary>
        /// Column names in the order AusgabeAddison writes values, with a trailing delimiter just
        /// like each data row.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        { 
            StringBuilder strBufferHeader = new StringBuilder();            

            strBufferHeader.Append("Mandant" + faktoren.Delimiter);
            strBufferHeader.Append("Exportdatum" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Nummer" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Bezeichnung" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Kurzbezeichnung" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Verantwortlich" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Typ" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Vortrag" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Leitkostenstelle" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Startdatum" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1Abgerechnet" + faktoren.Delimiter);
            strBufferHeader.Append("Kost1AbgerechnetDatum" + faktoren.Delimiter);            
            strBufferHeader.Append("Kost1Notiz" + faktoren.Delimiter);            
            
            return strBufferHeader.ToString();            
        }

        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder strBufferAusgabe = new StringBuilder();               
            
            // Numbers and dates go through string.Format with the current culture; text fields are
            // appended unquoted.
            strBufferAusgabe.Append(string.Format("{0}{1}", Mandant, faktoren.Delimiter));
            // Exportdatum is read fresh for each row, so rows written at different moments carry
            // different times.
            strBufferAusgabe.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));
            strBufferAusgabe.Append(string.Format("{0}{1}", Nummer, faktoren.Delimiter));
            strBufferAusgabe.Append(Bezeichnung + faktoren.Delimiter);
            strBufferAusgabe.Append(Kurzbezeichnung + faktoren.Delimiter);
            strBufferAusgabe.Append(Verantwortlich + faktoren.Delimiter);
            strBufferAusgabe.Append(Typ + faktoren.Delimiter);
            strBufferAusgabe.Append(string.Format("{0}{1}", Vortrag, faktoren.Delimiter));
            strBufferAusgabe.Append(Leitkostenstelle + faktoren.Delimiter);
            strBufferAusgabe.Append(Startdatum + faktoren.Delimiter);
            strBufferAusgabe.Append(string.Format("{0}{1}", Abgerechnet, faktoren.Delimiter));
            strBufferAusgabe.Append(AbgerechnetDatum + faktoren.Delimiter);
            strBufferAusgabe.Append(Notiz + faktoren.Delimiter);

            return strBufferAusgabe.ToString();

        }

    }

}
