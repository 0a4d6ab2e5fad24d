/*
 * Reads the general ledger accounts of one client's fiscal year through the Addison.Connect
 * accounting objects and turns each account into one delimited text row. GetSachkontenstamm opens
 * the fiscal year found from JahrVon, walks the accounts with GetFirst and GetNext, and fills a
 * new AddSachkonto for each. In direct-output mode each record is appended to a file at once and
 * the list is emptied; otherwise the records are returned together. AusgabeHeader and
 * AusgabeAddison build the header and data lines with the same 29 columns in the same order, so a
 * change to one must be mirrored in the other.
 */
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
    /// General ledger account master data with its plan figures; one instance serves both as the
    /// reader and as one record. The fields follow the StammSachkonten table.
    /// </summary>
    public class AddSachkonto : IDataItem
    {
        /// <summary>
        /// Client number, copied from faktoren.MandantNummer for every record rather than read from
        /// the account.
        /// </summary>
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public string KURZBEZ { get; private set; }
        public string BEZEICHNUNG { get; private set; }
        public string KONTENART { get; private set; }
        public string STEUERSLBeginnWJ { get; private set; }
        public string STEUERSLEndeWJ { get; private set; }
        /// <summary>
        /// The account flags are stored as integers via Convert.ToInt32, so the output shows them
        /// as numbers.
        /// </summary>
        public int KOST1EiNGABE { get; private set; }
        public int KOST2EINGABE { get; private set; }
        public int GESPERRT { get; private set; }
        public string HINWEIS { get; private set; }
        public int UNTERKONTENJA { get; private set; }
        /// <summary>
        /// The plan figures keep their default of 0 only on instances that are never filled, such
        /// as the instance used to call the reader.
        /// </summary>
        public double PlanzahlGesamt { get; private set; } = 0;
        public double Planzahl1 { get; private set; } = 0;
        public double Planzahl2 { get; private set; } = 0;
        public double Planzahl3 { get; private set; } = 0;
        public double Planzahl4 { get; private set; } = 0;
        public double Planzahl5 { get; private set; } = 0;
        public double Planzahl6 { get; private set; } = 0;
        public double Planzahl7 { get; private set; } = 0;
        public double Planzahl8 { get; private set; } = 0;
        public double Planzahl9 { get; private set; } = 0;
        public double Planzahl10 { get; private set; } = 0;
        public double Planzahl11 { get; private set; } = 0;
        public double Planzahl12 { get; private set; } = 0;

        /// <summary>
        /// Walks every general ledger account of the fiscal year that starts at JahrVon and emits
        /// one record for each account.
        /// </summary>
        public List<IDataItem> GetSachkontenstamm(Steuerung steuerung, Addison.Connect.ABasic.AddBOManager addBOManager, Faktoren faktoren)
        {
            // In direct mode this list holds at most the current account, because it is cleared
            // after each write.
            List<IDataItem> sachkontenliste = new List<IDataItem>();
            Addison.Connect.ABasic.AddProject projekt;
            Addison.Connect.ABasic.IAddMandant mandant;
            Addison.Connect.AFibu.AddFibuProjectImp rwFibuProjekt;
            // These three instances are replaced by the objects read from the fiscal year when a
            // project exists.
            Addison.Connect.AFibu.RwSachkonten rwSachkonten = new RwSachkonten();
            Addison.Connect.AFibu.RwFibuKonto rwFibuKonto = new RwFibuKonto();
            Addison.Connect.AFibu.RwFibuWJ rwFibuWJ = new RwFibuWJ();
            // When the client has no accounting project, nothing is read and an empty list is
            // returned.
            mandant = addBOManager[faktoren.MandantNummer];
            projekt = mandant.GetFibuProject;

            string Timestamp = Faktoren.Zeitstempel;

            // The extension is .txt when OptExportTxt is set, otherwise .csv.
            string EndungCSV = ".csv";
            if (faktoren.OptExportTxt)
            {
                EndungCSV = ".txt";
            }

            string Dateiname = string.Empty;
            if (faktoren.OptTimestampYes)
            {
                // For client 1234 with a timestamp this gives
                // "1234_Direkt_Stamm_Sachkonten_<timestamp>.csv"; without one it is
                // "1234_Direkt_Stamm_Sachkonten.csv", so repeated runs append to the same file.
                Dateiname = string.Format("{0}{1}{2}{3}{4}", faktoren.MandantNummer, "_Direkt_Stamm_Sachkonten", "_", Timestamp, EndungCSV);
            }
            else
            {
                Dateiname = string.Format("{0}{1}{2}", faktoren.MandantNummer, "_Direkt_Stamm_Sachkonten", EndungCSV);
            }

            if (projekt != null)
            {
                rwFibuProjekt = new AddFibuProjectImp();
                rwFibuProjekt.AttachMandantenNr(faktoren.MandantNummer);
                // The fiscal year is looked up by the month and year of JahrVon, e.g. month 7 and
                // its year, not by JahrBis.
                rwFibuWJ = rwFibuProjekt.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                rwSachkonten = rwFibuWJ.m_Sachkonten;
                // GetFirst returns null when the year has no accounts, and the loop is skipped.
                rwFibuKonto = rwSachkonten.GetFirst;

                while (rwFibuKonto != null)
                {
                    AddSachkonto sachkonto = new AddSachkonto();
                    sachkonto.Mandant = faktoren.MandantNummer;
                    sachkonto.KONTO = rwFibuKonto.m_KontoNr;
                    sachkonto.KURZBEZ = rwFibuKonto.m_Kurzbezeichnung;
                    sachkonto.BEZEICHNUNG = rwFibuKonto.m_Name;
                    sachkonto.KONTENART = rwFibuKonto.m_Kontenart;
                    sachkonto.HINWEIS = rwFibuKonto.m_Hinweis;
                    // Every semicolon in the four text fields is replaced with
                    // ReplaceCharStammdaten; KONTO and the tax keys are written as read.
                    if (faktoren.ChkSemikolonStammdaten)
                    {
                        sachkonto.KURZBEZ = sachkonto.KURZBEZ.Replace(";", faktoren.ReplaceCharStammdaten);
                        sachkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG.Replace(";", faktoren.ReplaceCharStammdaten);
                        sachkonto.KONTENART = sachkonto.KONTENART.Replace(";", faktoren.ReplaceCharStammdaten);
                        sachkonto.HINWEIS = sachkonto.HINWEIS.Replace(";", faktoren.ReplaceCharStammdaten);
                    }
                    sachkonto.KOST1EiNGABE = Convert.ToInt32(rwFibuKonto.m_Kost1EingabePflicht);
                    sachkonto.KOST2EINGABE = Convert.ToInt32(rwFibuKonto.m_Kost2EingabePflicht);
                    sachkonto.GESPERRT = Convert.ToInt32(rwFibuKonto.m_Gesperrt);
                    sachkonto.UNTERKONTENJA = Convert.ToInt32(rwFibuKonto.m_HasUnterkonten);
                    // Tax key in effect at the start and at the end of the fiscal year.
                    sachkonto.STEUERSLBeginnWJ = rwFibuKonto.get_m_SteuerSL(rwFibuWJ.m_Beginn);
                    sachkonto.STEUERSLEndeWJ = rwFibuKonto.get_m_SteuerSL(rwFibuWJ.m_Ende);

                    // From and to are the same period, so each call returns a single month; 1 to
                    // 12 returns the yearly total.
                    sachkonto.Planzahl1 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(1, 1));
                    sachkonto.Planzahl2 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(2, 2));
                    sachkonto.Planzahl3 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(3, 3));
                    sachkonto.Planzahl4 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(4, 4));
                    sachkonto.Planzahl5 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(5, 5));
                    sachkonto.Planzahl6 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(6, 6));
                    sachkonto.Planzahl7 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(7, 7));
                    sachkonto.Planzahl8 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(8, 8));
                    sachkonto.Planzahl9 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(9, 9));
                    sachkonto.Planzahl10 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(10, 10));
                    sachkonto.Planzahl11 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(11, 11));
                    sachkonto.Planzahl12 = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(12, 12));
                    sachkonto.PlanzahlGesamt = Convert.ToDouble(rwFibuKonto.get_GetPlanzahlVonBis(1, 12));

                    sachkontenliste.Add(sachkonto);

                    // Direct output writes each account as soon as it is read instead of holding
                    // the whole chart in memory.
                    if (faktoren.OptDirektAusgabeJa)
                    {
                        // The folder is export path, client number and "JahrVon-JahrBis" as short
                        // dates, the same text as the Wirtschaftsjahr column.
                        string Pfad = Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());
                        if (!Directory.Exists(Pfad))
                        {
                            Directory.CreateDirectory(Pfad);
                        }

                        List<string> Zeilen = new List<string>();
                        // The list holds only the current account here, so this record supplies
                        // the header, which is written only when the file does not exist yet and
                        // therefore appears once at its top.
                        IDataItem sachkontodaten = sachkontenliste.FirstOrDefault();
                        if (!File.Exists(Path.Combine(Pfad, Dateiname)))
                        {
                            Zeilen.Add(sachkontodaten.AusgabeHeader(faktoren).ToString());
                        }

                        foreach (IDataItem eindatenzeile in sachkontenliste)
                        {
                            Zeilen.Add(eindatenzeile.AusgabeAddison(faktoren).ToString());
                        }

                        // Lines are appended with Encoding.Default, so existing content of the
                        // file is kept.
                        File.AppendAllLines(Path.Combine(Pfad, Dateiname), Zeilen.ToArray(), Encoding.Default);

                        // Clearing the list makes the next pass write only its own row and leaves
                        // the returned list empty in direct mode; the counter rises once per
                        // written account.
                        sachkontenliste.Clear();
                        Zeilen.Clear();
                        faktoren.AnzahlSachkonten++;
                    }

                    // The COM object of the current account is released before moving to the next
                    // one.
                    if (Marshal.IsComObject(rwFibuKonto)) Marshal.ReleaseComObject(rwFibuKonto);
                    rwFibuKonto = rwSachkonten.GetNext;
                }
            }

            // Outside direct mode the count comes from the collected list; if neither output
            // option is set, AnzahlSachkonten is left unchanged.
            if ((faktoren.OptDirektAusgabeNein))
            {
                faktoren.AnzahlSachkonten = sachkontenliste.Count;
            }
            return sachkontenliste;
        }

        /// <summary>
        /// Name suffix for the non-direct export file, without the "_Direkt" part used by the
        /// direct output.
        /// </summary>
        public string ExportName()
        {
            return "_Stamm_Sachkonten";
        }

        /// <summary>
        /// Each column name is followed by the delimiter, including the last, so the header ends
        /// with a delimiter just like the data lines.
        /// </summary>
        public string AusgabeHeader(Faktoren faktoren)
        {
            StringBuilder sachkontoPool = new StringBuilder();
            sachkontoPool.Append("Mandant" + faktoren.Delimiter);
            sachkontoPool.Append("Wirtschaftsjahr" + faktoren.Delimiter);
            sachkontoPool.Append("Exportdatum" + faktoren.Delimiter);
            sachkontoPool.Append("KONTO" + faktoren.Delimiter);
            sachkontoPool.Append("KURZBEZ" + faktoren.Delimiter);
            sachkontoPool.Append("BEZEICHNUNG" + faktoren.Delimiter);
            sachkontoPool.Append("KONTENART" + faktoren.Delimiter);
            sachkontoPool.Append("STEUERSLBeginnWJ" + faktoren.Delimiter);
            sachkontoPool.Append("STEUERSLEndeWJ" + faktoren.Delimiter);
            sachkontoPool.Append("KOST1EiNGABE" + faktoren.Delimiter);
            sachkontoPool.Append("KOST2EiNGABE" + faktoren.Delimiter);
            sachkontoPool.Append("GESPERRT" + faktoren.Delimiter);
            sachkontoPool.Append("HINWEIS" + faktoren.Delimiter);
            sachkontoPool.Append("UNTERKONTENJA" + faktoren.Delimiter);
            sachkontoPool.Append("PlanzahlGesamt" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl1" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl2" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl3" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl4" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl5" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl6" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl7" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl8" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl9" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl10" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl11" + faktoren.Delimiter);
            sachkontoPool.Append("Planzahl12" + faktoren.Delimiter);
            sachkontoPool.Append("WirtschaftsjahrAnfang" + faktoren.Delimiter);
            sachkontoPool.Append("WirtschaftsjahrEnde" + faktoren.Delimiter);
            return sachkontoPool.ToString();
        }

        public string AusgabeAddison(Faktoren faktoren)
        {
            StringBuilder sachkontoPool = new StringBuilder();
            sachkontoPool.Append(string.Format("{0}{1}", this.Mandant, faktoren.Delimiter));
            // The fiscal year column is "JahrVon-JahrBis" in short date format, taken from
            // faktoren and not from the fiscal year object read in the reader.
            sachkontoPool.Append(faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString() + faktoren.Delimiter);
            // The export date is taken at the moment each line is formatted, so rows of one run
            // can carry different times.
            sachkontoPool.Append(string.Format("{0}{1}", DateTime.Now, faktoren.Delimiter));
            sachkontoPool.Append(this.KONTO + faktoren.Delimiter);
            sachkontoPool.Append(this.KURZBEZ + faktoren.Delimiter);
            sachkontoPool.Append(this.BEZEICHNUNG + faktoren.Delimiter);
            sachkontoPool.Append(this.KONTENART + faktoren.Delimiter);
            sachkontoPool.Append(this.STEUERSLBeginnWJ + faktoren.Delimiter);
            sachkontoPool.Append(this.STEUERSLEndeWJ + faktoren.Delimiter);
            sachkontoPool.Append(string.Format("{0}{1}", this.KOST1EiNGABE, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.KOST2EINGABE, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.GESPERRT, faktoren.Delimiter));
            sachkontoPool.Append(this.HINWEIS + faktoren.Delimiter);
            sachkontoPool.Append(string.Format("{0}{1}", this.UNTERKONTENJA, faktoren.Delimiter));
            // The doubles are formatted with the current culture, so the decimal separator depends
            // on the machine's settings.
            sachkontoPool.Append(string.Format("{0}{1}", this.PlanzahlGesamt, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl1, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl2, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl3, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl4, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl5, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl6, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl7, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl8, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl9, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl10, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl11, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", this.Planzahl12, faktoren.Delimiter));
            // The last two columns use the full default DateTime format, with the time of day,
            // unlike the short dates of the second column.
            sachkontoPool.Append(string.Format("{0}{1}", faktoren.JahrVon, faktoren.Delimiter));
            sachkontoPool.Append(string.Format("{0}{1}", faktoren.JahrBis, faktoren.Delimiter));
            return sachkontoPool.ToString();
        }
    }
}
