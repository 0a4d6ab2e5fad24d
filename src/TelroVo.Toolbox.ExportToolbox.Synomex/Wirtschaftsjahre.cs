/*
 * Builds one export record for a client and the requested fiscal-year range, from the Addison
 * business-object manager and, where possible, the client's Fibu fiscal year. GetWirtschatfsjahre
 * resolves the client and fills name, short name and the JahrVon/JahrBis range. For non-private
 * clients with a Fibu project and the FiBu option set, it adds the chart of accounts and the
 * taxation type. The record is then either returned in a list for the caller or, with direct
 * output, appended to a file and the list returned empty. AusgabeHeader and AusgabeAddison produce
 * the matching header and data line for either path.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// One record for each client and selected fiscal year, with name, chart of accounts and
    /// taxation type.
    /// </summary>
    public class Wirtschaftsjahre : IDataItem
    {
        public int Mandant { get; private set; }

        public string Name1 { get; private set; }
        public string KURZBEZ { get; private set; }

        
        public DateTime WirtschaftsjahrAnfang { get; private set; }
        public DateTime WirtschaftsjahrEnde { get; private set; }

        public string Wirtschaftsjahr { get; set; }
        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;




        /// <summary>
        /// Always yields at most one record, for the client in faktoren.MandantNummer.
        /// </summary>
        public List<IDataItem> GetWirtschatfsjahre(Steuerung steuerung, Addison.Connect.ABasic.AddBOManager addBOManager, Faktoren faktoren)
        {

            // Stays empty when the client lookup yields null, and ends up empty again after direct
            // output.
            List<IDataItem> wirtschaftsjahreliste = new List<IDataItem>();
            Addison.Connect.ABasic.AddProject projekt;
            Addison.Connect.ABasic.IAddMandant mandant;
            Addison.Connect.AFibu.AddFibuProjectImp rwFibuProjektTest;
            RwSachkonten rwSachkonten = new RwSachkonten();

            Addison.Connect.AFibu.RwFibuKonto rwFibuKonto = new RwFibuKonto();
            Addison.Connect.AFibu.RwFibuWJ rwFibuWJDE = new RwFibuWJ();


            // The timestamp and file name are built up front even when direct output is off; only
            // the direct-output branch uses them.
            string Timestamp = Faktoren.Zeitstempel;

            string EndungCSV = ".csv";
            if (faktoren.OptExportTxt)
            {
                EndungCSV = ".txt";
            }

            string Dateiname = string.Empty;
            // For client 1001 this gives "1001_Direkt_Wirtschaftsjahre_<time>.csv" with a
            // timestamp, or "1001_Direkt_Wirtschaftsjahre.txt" for TXT without one. Without a
            // timestamp, repeated runs keep appending to the same file.
            if (faktoren.OptTimestampYes)
            {
                Dateiname = string.Format("{0}{1}{2}{3}{4}", faktoren.MandantNummer, "_Direkt_Wirtschaftsjahre", "_", Timestamp, EndungCSV);
            }
            else
            {
                Dateiname = string.Format("{0}{1}{2}", faktoren.MandantNummer, "_Direkt_Wirtschaftsjahre", EndungCSV);
            }

            // With a null client, nothing is built or written and the empty list is returned.
            mandant = addBOManager[faktoren.MandantNummer];
            if (mandant != null)
            {
            
                    // The record gets its basic fields before any fiscal-year lookup, so it is
                    // still written with empty chart and taxation when that lookup fails or is
                    // skipped.
                    Wirtschaftsjahre datenlieferant = new Wirtschaftsjahre();
                    datenlieferant.Mandant = faktoren.MandantNummer;
                    datenlieferant.Name1 = mandant.m_Name;
                    datenlieferant.KURZBEZ = mandant.m_Kurzname;
                    // Start and end come from the requested range, not from the fiscal year stored
                    // in the accounting system.
                    datenlieferant.WirtschaftsjahrAnfang = faktoren.JahrVon;
                    datenlieferant.WirtschaftsjahrEnde = faktoren.JahrBis;
               

                // For private clients no fiscal-year lookup is made, and Kontenrahmen and
                // Versteuerung stay empty.
                if (mandant.IsTypPrivat != 1)
                {
                    projekt = mandant.GetFibuProject;
                    if (projekt != null)
                    {
                        try
                        {
                            // Any exception while attaching the client or searching the fiscal
                            // year lands in the outer catch, and the record is still added with
                            // empty chart and taxation fields.
                            rwFibuProjektTest = new Addison.Connect.AFibu.AddFibuProjectImp();
                            rwFibuProjektTest.AttachMandantenNr(faktoren.MandantNummer);

                            // The chart of accounts and the taxation type are only read when the
                            // FiBu program option is checked.
                            if (faktoren.ChkProgFibu == true)
                            {
                                // Only the month and year of JahrVon select the fiscal year; with
                                // the default JahrVon of 1 January 1900 that is month 1 of 1900.
                                rwFibuWJDE = rwFibuProjektTest.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                                rwSachkonten = rwFibuWJDE.m_Sachkonten;
                                rwFibuKonto = rwSachkonten.GetFirst;
                                try
                                {
                                    // The chart of accounts is stored as its string form, so an
                                    // empty value only arises from the reset in the catch.
                                    datenlieferant.Kontenrahmen = rwFibuWJDE.m_Kontenrahmen.ToString();
                                    datenlieferant.Versteuerung = rwFibuWJDE.m_Istversteuerer.ToString();

                                    // The numeric flag is turned into a label: 0 becomes "Soll
                                    // oder Frei" and 1 becomes "Ist"; any other value is kept as
                                    // the digit.
                                    if (datenlieferant.Versteuerung == "0")
                                    {
                                        datenlieferant.Versteuerung = "Soll oder Frei";
                                    }
                                    else if (datenlieferant.Versteuerung == "1")
                                    {
                                        datenlieferant.Versteuerung = "Ist";
                                    }

                                }
                                catch (Exception e)
                                {
                                    // On a read error both fields are reset together, so the
                                    // record never carries one value without the other.
                                    datenlieferant.Kontenrahmen = string.Empty;
                                    datenlieferant.Versteuerung = string.Empty;
                                }
                                
                                
                                
                                
                            }
                            }
                        catch (Exception e)
                        {
                        }
                    }
                }

                wirtschaftsjahreliste.Add(datenlieferant);


                // Direct output writes the record, empties the list and returns it empty, just as
                // in the sub-account reader.
                if (faktoren.OptDirektAusgabeJa)
                {
                    // The folder is PathExport, then the client number, then the range in the
                    // current culture's short date format, e.g. "1001\01.01.1900-31.12.1900" under
                    // a German culture.
                    string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                    if (!Directory.Exists(Pfad))
                    {
                        // CreateDirectory also creates any missing parent folders, such as the
                        // client folder.
                        Directory.CreateDirectory(Pfad);
                    }

                    List<string> Zeilen = new List<string>();

                    // The list holds exactly the record just added here, so the first item is
                    // never null at this point.
                    IDataItem datenlieferantdaten = wirtschaftsjahreliste.FirstOrDefault();

                    // The header is written only when the file is new, so a file appended across
                    // runs keeps a single header line.
                    if (!File.Exists(Path.Combine(Pfad, Dateiname)))
                    {
                        Zeilen.Add(datenlieferantdaten.AusgabeHeader(faktoren).ToString());

                    }

                    foreach (IDataItem eindatenzeile in wirtschaftsjahreliste)
                    {
                        Zeilen.Add(eindatenzeile.AusgabeAddison(faktoren).ToString());
                    }

                    // AppendAllLines creates the file if needed. Encoding.Default decides how
                    // umlauts in names are stored.
                    File.AppendAllLines(Path.Combine(Pfad, Dateiname), Zeilen.ToArray(), Encoding.Default);



                    wirtschaftsjahreliste.Clear();
                    Zeilen.Clear();
                }


            }

            return wirtschaftsjahreliste;
        }

        /// <summary>
        /// The suffix lacks the "_Direkt" part that the direct-output file name carries.
        /// </summary>
        public string ExportName()
        {
            return "_Wirtschaftsjahre";
        }

        /// <summary>
        /// The column order must match AusgabeAddison, and each column ends with the delimiter.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder datenlieferantPool = new StringBuilder();
            datenlieferantPool.Append("Mandant" + faktoren.Delimiter);
            datenlieferantPool.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            datenlieferantPool.Append("Exportdatum" + faktoren.Delimiter);

            datenlieferantPool.Append("Name1" + faktoren.Delimiter);
            datenlieferantPool.Append("KURZBEZ" + faktoren.Delimiter);
            datenlieferantPool.Append("Kontenrahmen" + faktoren.Delimiter);
            datenlieferantPool.Append("Versteuerung" + faktoren.Delimiter);

            datenlieferantPool.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            datenlieferantPool.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
            return datenlieferantPool.ToString();
        }


        /// <summary>
        /// Same column order as AusgabeHeader; every field, the last included, ends with the
        /// delimiter.
        /// </summary>
        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder datenlieferantPool = new StringBuilder();

            datenlieferantPool.Append(string.Format("{0}{1}", this.Mandant, faktoren.Delimiter));
            // The Wirtschaftsjahr column is built from faktoren at output time, not from the
            // record's Wirtschaftsjahr property, which this class never sets.
            datenlieferantPool.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export date is read anew for each line and formatted with the current culture.
            datenlieferantPool.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));

            datenlieferantPool.Append(this.Name1 + faktoren.Delimiter);
            datenlieferantPool.Append(this.KURZBEZ + faktoren.Delimiter);
            datenlieferantPool.Append(this.Kontenrahmen + faktoren.Delimiter);
            datenlieferantPool.Append(this.Versteuerung + faktoren.Delimiter);

            // Start and end are written with their time of day, so the default JahrVon appears
            // with 00:00:01 in the current culture's date-time format.
            datenlieferantPool.Append(string.Format("{0}{1}", this.WirtschaftsjahrAnfang, faktoren.Delimiter));
            datenlieferantPool.Append(string.Format("{0}{1}", this.WirtschaftsjahrEnde, faktoren.Delimiter));


            return datenlieferantPool.ToString();
        }


    }
}
